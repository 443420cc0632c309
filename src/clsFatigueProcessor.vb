Imports ManageParameters
Imports CentralHandlerLibrary

Public Class clsFatigueProcessor

    'Main class for validating trip plans, work diaries, and getting driver rankings.

    Private Shared _typFatigueSetup As cls_TMS_FatigueSetup
    ''' <summary>
    ''' Newest LastUpdated seen when the industry rules were last loaded.
    ''' </summary>
    Private Shared _dteIndustRuleUpdated As Date
    Private Shared _dteCompRuleUpdated As Date

    ''' <summary>
    ''' Shared by all instances and filled by InitialiseRules.
    ''' </summary>
    Private Shared _lstBFMFatigueRules As New List(Of cls_TMS_FatigueRule)
    Private Shared _lstStdFatigueRules As New List(Of cls_TMS_FatigueRule)

    Private Shared _lstCompanyBFMRules As New List(Of cls_TMS_FatigueRule)
    Private Shared _lstCompanySTDRules As New List(Of cls_TMS_FatigueRule)

    ''' <summary>
    ''' Per instance. It is reset at the start of each public run and set by AbortProcess or by an
    ''' error, and loops stop at their next check of it.
    ''' </summary>
    Private _bAbortProcessing As Boolean = False

    Private Shared _lSTDSchemeID As Long
    Private Shared _lBFMSchemeID As Long

    ''' <summary>
    ''' Set during plan generation when a breach cannot be repaired after trip start, and reported
    ''' in FatigueProcessorResults.
    ''' </summary>
    Private _bLongBreachAtStart As Boolean

    '////////////////////////
    '// Name: Inialise
    '//		 Loads both the industry and company fatigue rules.
    '//
    '//////////////////////////////////////////////////////////////////////////////////////

    Private Shared Sub InitialiseRules(ByVal typConnection As clsConnectionVars)
        ' Rules are cached in Shared lists used by every instance. They are reloaded only when a
        ' list is empty or the newest LastUpdated in the table is later than the cached one. A
        ' failed timestamp read forces a reload.
        Try
            Dim bLoadIndusRules As Boolean
            Dim dtsRulesData As DataSet, sSQL As String = ""

            'Get fatigue settings.
            _typFatigueSetup = clsFatigueSetup.GetTMS_FatigueSetup("", typConnection)

            ' Industry Rules.
            If _lstStdFatigueRules.Count = 0 Then
                bLoadIndusRules = True
            Else
                sSQL = "SELECT TOP 1 LastUpdated FROM TMS_FatigueRule ORDER BY LastUpdated DESC"
                dtsRulesData = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRulesData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bLoadIndusRules = True
                    Case DBConnector.TrueFalseErrorType.False
                        ' Any updates for standard rules?
                        If dtsRulesData.Tables(0).Rows(0)("LastUpdated") > _dteIndustRuleUpdated Then bLoadIndusRules = True
                End Select
            End If

            If bLoadIndusRules = True Then
                ' The scheme IDs are read only while _lSTDSchemeID is 0. Val gives 0 for text that
                ' is not a number, in which case they are read again on the next load.
                If _lSTDSchemeID = 0 Then
                    ' Get Fatigue Scheme ID's
                    _lSTDSchemeID = Val(typConnection.prmParameters.GetParamID("FATIGUE_SCHEME", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.None))
                    _lBFMSchemeID = Val(typConnection.prmParameters.GetParamID("FATIGUE_SCHEME", SearchParam_Types.NumField1, 2, SearchParam_SortByTypes.None))
                End If

                ' The lists are cleared in place. Validation and generation hold references to
                ' these same lists, not copies.
                Call _lstStdFatigueRules.Clear()
                Call _lstBFMFatigueRules.Clear()

                ' Loaded sorted by scheme, then TimePeriod. GenerateDriverRank depends on this
                ' order for its weights.
                sSQL = clsFatigueRule.GetSQL_TMS_FatigueRule("ORDER BY FatigueSchemeID, TimePeriod", typConnection)
                dtsRulesData = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRulesData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsRulesData.Tables(0)
                            For i As Integer = 0 To .Rows.Count - 1
                                Dim typRule As cls_TMS_FatigueRule = clsFatigueRule.Populate_TMS_FatigueRule(dtsRulesData, typConnection, i)

                                ' Rows for the STD scheme ID go to the standard list; every other
                                ' scheme goes to the BFM list.
                                If typRule.FatigueSchemeID = _lSTDSchemeID Then
                                    _lstStdFatigueRules.Add(typRule)
                                Else
                                    _lstBFMFatigueRules.Add(typRule)
                                End If
                            Next
                        End With
                        ' Newest LastUpdated among the loaded rows, compared on the next call.
                        _dteIndustRuleUpdated = CDate((New DataView(dtsRulesData.Tables(0), "", "LastUpdated DESC", DataViewRowState.CurrentRows))(0)("LastUpdated"))
                End Select
            End If

            ' Company Rules.
            InitialiseCompanyRules(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Shared Sub InitialiseCompanyRules(ByVal typConnection As clsConnectionVars)
        Try
            Dim bLoadCompRules As Boolean
            Dim dtsRulesData As DataSet, sSQL As String = ""

            ' Company Rules.
            If _lstCompanySTDRules.Count = 0 Then
                ' Only the company STD list is tested, so with no company STD rules the company
                ' rules are read again on every call.
                bLoadCompRules = True
            Else
                sSQL = "SELECT TOP 1 LastUpdated FROM TMS_CompanyFatigueRule ORDER BY LastUpdated DESC"
                dtsRulesData = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRulesData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bLoadCompRules = True
                    Case DBConnector.TrueFalseErrorType.False
                        ' Any updates for standard rules?
                        If dtsRulesData.Tables(0).Rows(0)("LastUpdated") > _dteCompRuleUpdated Then bLoadCompRules = True
                End Select
            End If

            If bLoadCompRules = True Then
                Call _lstCompanySTDRules.Clear()
                Call _lstCompanyBFMRules.Clear()

                sSQL = clsCompanyFatigueRule.GetSQL_TMS_CompanyFatigueRule("ORDER BY FatigueSchemeID, TimePeriod", typConnection)
                dtsRulesData = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRulesData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsRulesData.Tables(0)
                            For i As Integer = 0 To .Rows.Count - 1
                                Dim typRule As cls_TMS_FatigueRule = clsCompanyFatigueRule.Populate_TMS_CompanyFatigueRule(dtsRulesData, typConnection, i)

                                ' Company rules are split by the same STD scheme ID, so
                                ' InitialiseRules must have set it first.
                                If typRule.FatigueSchemeID = _lSTDSchemeID Then
                                    _lstCompanySTDRules.Add(typRule)
                                Else
                                    _lstCompanyBFMRules.Add(typRule)
                                End If
                            Next
                        End With
                        _dteCompRuleUpdated = CDate((New DataView(dtsRulesData.Tables(0), "", "LastUpdated DESC", DataViewRowState.CurrentRows))(0)("LastUpdated"))
                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


#Region "Events"

    Public Event FinishedValidation(ByVal sender As Object, ByVal e As ValidationResults)
    Public Event TripPlanGenerated(ByVal sender As Object, ByVal e As FatigueProcessorResults)
    Public Event DriverRankingsGenerated(ByVal sender As Object, ByVal e As DriverRankingResults)
    Public Event FinishedWorkDiaryValidation(ByVal sender As Object, ByVal e As ValidationResults)

#End Region

#Region "Validation Results Class"

    ''' <summary>
    ''' Working state of one rule check. PopulateResult overwrites it on every row, so after a
    ''' breach it describes the window at the breaching row.
    ''' </summary>
    Private Class cls_ValidationResults

        Public ValidResult As Boolean
        Public BreachTime As DateTime
        Public NumRequiredBlocks As Integer
        Public NumBlocks As Integer
        Public WorkHours As Decimal
        Public RestHours As Decimal
        Public TimeIndex As Integer
        Public EndLastRestBlock As DateTime
        Public Reason As eFatigueReason
        Public WorkFromLastRest As Decimal
        Public LastNightHours As Decimal
        Public LastWorkHours As Decimal

    End Class

    ''' <summary>
    ''' Totals for one 24-hour slice. NightHours is a part of WorkHours, not added to it.
    ''' </summary>
    Public Class cls_LongHour

        Public NightHours As Decimal
        Public WorkHours As Decimal

    End Class

#End Region

#Region "Rest Block Class"

    ''' <summary>
    ''' A rest the plan generator wants to place; RestLength 0 means none. AllowMerge lets rest
    ''' already in the diary count toward it. ApplyRestBeforeTime places it backwards from the row
    ''' at FinishTime.
    ''' </summary>
    Private Class cls_TripPlanRest

        Public StartTime As DateTime
        Public FinishTime As DateTime
        Public RestLength As Decimal
        Public FatigueRule As cls_TMS_FatigueRule
        Public NumPeriods As Integer
        Public AllowMerge As Boolean
        Public ConsecutiveRest As Boolean
        Public ApplyRestBeforeTime As Boolean

    End Class

    ''' <summary>
    ''' Public Class containing Driver Ranking results.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DriverRankingResults : Inherits EventArgs

        Private _dicDriverRankings As Dictionary(Of Long, cls_DriverRanking)
        Private _bHasAborted As Boolean

        Public ReadOnly Property DriverRankings As Dictionary(Of Long, cls_DriverRanking)
            Get
                Return _dicDriverRankings
            End Get
        End Property

        Public ReadOnly Property HasAborted As Boolean
            Get
                Return _bHasAborted
            End Get
        End Property

        '///////////////////////////////////////////////////////////////////////////////
        '// Name: [New]
        '//       
        '// Get class ready for use 
        '//
        '///////////////////////////////////////////////////////////////////////////////
        Public Sub New(ByVal dicDriverRankings As Dictionary(Of Long, cls_DriverRanking), ByVal bHasAborted As Boolean)
            MyBase.New()

            ' Populate the class fields
            _dicDriverRankings = dicDriverRankings
            _bHasAborted = bHasAborted
        End Sub

    End Class

    ''' <summary>
    ''' Public Class containing validation results.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ValidationResults : Inherits EventArgs

        Private _dteBreachTime As Date
        Private _bValidResult As Boolean
        Private _eBreachReason As eFatigueReason
        Private _lRuleID As Long
        Private _bIsIndustryBreach As Boolean
        Private _decTimePeriod As Decimal
        Private _bAborted As Boolean

        Public ReadOnly Property BreachTime As Date
            Get
                Return _dteBreachTime
            End Get
        End Property

        Public ReadOnly Property ValidResult As Boolean
            Get
                Return _bValidResult
            End Get
        End Property

        Public ReadOnly Property BreachReason As eFatigueReason
            Get
                Return _eBreachReason
            End Get
        End Property

        Public ReadOnly Property RuleID As Long
            Get
                Return _lRuleID
            End Get
        End Property

        Public ReadOnly Property TimePeriod As Decimal
            Get
                Return _decTimePeriod
            End Get
        End Property

        Public ReadOnly Property IsIndustryBreach
            Get
                Return _bIsIndustryBreach
            End Get
        End Property

        Public ReadOnly Property Aborted As Boolean
            Get
                Return _bAborted
            End Get
        End Property

        '///////////////////////////////////////////////////////////////////////////////
        '// Name: [New]
        '//       
        '// Get class ready for use 
        '//
        '///////////////////////////////////////////////////////////////////////////////
        Public Sub New(ByVal bValidResult As Boolean, ByVal dteBreachTime As Date, ByVal eBreachReason As eFatigueReason, _
                       ByVal lRuleID As Long, ByVal decTimePeriod As Decimal, ByVal bIsIndustryBreach As Boolean, ByVal bAborted As Boolean)
            MyBase.New()

            ' Populate the class fields
            _bValidResult = bValidResult
            _dteBreachTime = dteBreachTime
            _eBreachReason = eBreachReason
            _lRuleID = lRuleID
            _decTimePeriod = decTimePeriod
            _bIsIndustryBreach = bIsIndustryBreach
            _bAborted = bAborted
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Class to store driver ranking and related info.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cls_DriverRanking

        Public DriverID As Long
        Public RequireAllDayRest As Boolean
        Public Ranking As Decimal

    End Class

    ''' <summary>
    ''' Stop processing.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AbortProcess(ByVal typConnection As clsConnectionVars)

        Try
            _bAbortProcessing = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region "Validation"

    ''' <summary>
    ''' Validate trip plan lines for current driver / casual & trip plan start date.
    ''' </summary>
    ''' <param name="lDriverID">ID of driver.</param>
    ''' <param name="bIsCasual">TRUE if is a casual driver.</param>
    ''' <param name="dtvTripPlanLines">Dataview of trip plan lines.</param>
    ''' <param name="eScheme">Fatigue scheme to use.</param>
    ''' <param name="lTimeZoneID">UI timezone of trip plan.</param>
    ''' <param name="lDriverTimeZoneID">UI timezone of driver</param>
    ''' <param name="lTripPlanID">ID of trip plan (if any).</param>
    ''' <param name="typConnection">Connection to database.</param>
    ''' <returns>True if a valid result, otherwise False.</returns>
    ''' <remarks></remarks>
    Public Function ValidateTripPlanLines(ByVal lDriverID As Long, ByVal bIsCasual As Boolean, ByVal dtvTripPlanLines As DataView, _
                                          ByVal eScheme As eFatigueScheme, ByVal lTimeZoneID As Long, ByVal lDriverTimeZoneID As Long, _
                                          ByVal lTripPlanID As Long, ByVal typConnection As clsConnectionVars) As ValidationResults
        ' Industry rules are checked first, and the first failing rule is reported. Company rules
        ' run only when the industry rules pass. An empty line view throws on its first row and is
        ' reported as invalid and aborted.
        Try

            InitialiseRules(typConnection)

            Dim typResult As cls_ValidationResults
            Dim typRule As cls_TMS_FatigueRule
            Dim dteStartDate As Date
            Dim lstRules As List(Of cls_TMS_FatigueRule), lstCompanyRules As List(Of cls_TMS_FatigueRule), iRuleNum As Integer
            Dim bValidTripPlan As Boolean
            Dim bIsIndustryBreach As Boolean

            ' Sort view to earliest time first.
            dtvTripPlanLines.Sort = "LineTime"

            ' Set start date.
            dteStartDate = CDate(dtvTripPlanLines(0)("LineTime"))
            If lDriverTimeZoneID <> lTimeZoneID Then
                dteStartDate = clsTimeZone.ConvertDate(dteStartDate, lTimeZoneID, lDriverTimeZoneID, typConnection)
            End If

            ' Create new class.
            typResult = New cls_ValidationResults
            ' A blank rule supplies ID and TimePeriod when nothing is breached.
            typRule = New cls_TMS_FatigueRule

            'Set processing flag to false.
            _bAbortProcessing = False

            ' Get relevant rules.
            If eScheme = eFatigueScheme.STD Then
                lstRules = _lstStdFatigueRules
                lstCompanyRules = _lstCompanySTDRules
            Else
                lstRules = _lstBFMFatigueRules
                lstCompanyRules = _lstCompanyBFMRules
            End If

            ' Get the last 14 days work records.
            Dim dtvWorkHours As DataView = GetWorkRecords(lDriverID, bIsCasual, dteStartDate, lDriverTimeZoneID, lTripPlanID, typConnection)

            ' Nothing means the history could not be read. No rule runs, and bValidTripPlan stays
            ' False.
            If dtvWorkHours IsNot Nothing Then
                ' Convert trip plan times to UTC
                Dim dtvTripPlanLinesUTC = ConvertTimes(dtvTripPlanLines, typConnection, lTimeZoneID, lDriverTimeZoneID)

                ' The lines are expanded and shifted from the plan's zone into the driver's zone.
                ' They are merged into the history and the view is re-sorted, so positions run in
                ' time order.
                dtvWorkHours.Table.Merge(dtvTripPlanLinesUTC.Table)
                dtvWorkHours.Sort = "LineTime"

                For iRuleNum = 0 To lstRules.Count - 1
                    If _bAbortProcessing Then Exit For

                    ' Validate rule.
                    typResult = ValidateRule(lstRules(iRuleNum), dtvWorkHours, dteStartDate, dteStartDate, typConnection)
                    ' The same date anchors the window and starts the checks, so breaches are
                    ' raised only from the plan's start onward.
                    bValidTripPlan = typResult.ValidResult
                    If Not typResult.ValidResult Then
                        typRule = lstRules(iRuleNum)
                        bIsIndustryBreach = True
                        Exit For
                    End If
                Next

                If typResult.ValidResult Then
                    For iRuleNum = 0 To lstCompanyRules.Count - 1
                        If _bAbortProcessing Then Exit For

                        ' Validate rule.
                        typResult = ValidateRule(lstCompanyRules(iRuleNum), dtvWorkHours, dteStartDate, dteStartDate, typConnection)
                        bValidTripPlan = typResult.ValidResult
                        If Not typResult.ValidResult Then
                            typRule = lstCompanyRules(iRuleNum)
                            bIsIndustryBreach = False
                            Exit For
                        End If
                    Next
                End If

                dtvTripPlanLines.RowFilter = ""
            End If

            Dim typValidationResults As ValidationResults = New ValidationResults(bValidTripPlan, typResult.BreachTime, typResult.Reason, typRule.ID, typRule.TimePeriod, bIsIndustryBreach, _bAbortProcessing)
            ' The event is raised before returning, on the error path as well.
            RaiseEvent FinishedValidation(Me, typValidationResults)
            Return typValidationResults

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Dim typValidationResults As ValidationResults = New ValidationResults(False, Nothing, Nothing, 0, 0, False, True)
            RaiseEvent FinishedValidation(Me, typValidationResults)
            Return typValidationResults
        End Try

    End Function

    ''' <summary>
    ''' Validate work diary lines for current driver / casual & diary line start date.
    ''' </summary>
    ''' <param name="lDriverID">ID of driver.</param>
    ''' <param name="bIsCasual">TRUE if is a casual driver.</param>
    ''' <param name="dtvWorkDiaryLines">Dataview of work diary lines.</param>
    ''' <param name="eScheme">Fatigue scheme to use.</param>
    ''' <param name="lTimeZoneID">UI timezone of work diary.</param>
    ''' <param name="dteDiaryDate">Date of work diary.</param>
    ''' <param name="typConnection">Connection to database.</param>
    ''' <returns>True if a valid result, otherwise False.</returns>
    ''' <remarks></remarks>
    Public Function ValidateWorkDiaryLines(ByVal lDriverID As Long, ByVal bIsCasual As Boolean, ByVal dtvWorkDiaryLines As DataView, _
                                           ByVal eScheme As eFatigueScheme, ByVal lTimeZoneID As Long, ByVal dteDiaryDate As Date, _
                                           ByVal typConnection As clsConnectionVars) As ValidationResults
        ' Same order as trip plan validation. The diary lines are merged as they are, without
        ' expansion, so they must already be quarter-hour rows. If no history can be read,
        ' bValidDiary stays True.
        Try
            Try

                InitialiseRules(typConnection)

                Dim dteStartTime As Date
                Dim dtvWorkHours As DataView
                Dim iRuleNum As Integer
                Dim lstRules As List(Of cls_TMS_FatigueRule), lstCompanyRules As List(Of cls_TMS_FatigueRule)
                Dim typResult As cls_ValidationResults
                Dim bValidDiary As Boolean
                Dim bIsIndustryBreach As Boolean
                Dim typRule As cls_TMS_FatigueRule

                ' Set start date.
                dteStartTime = dtvWorkDiaryLines(0)("LineTime")

                ' Create new class.
                typResult = New cls_ValidationResults
                bValidDiary = True
                typRule = New cls_TMS_FatigueRule

                'Set processing flag to false.
                _bAbortProcessing = False

                ' Diary date must be populated as this info is not available.
                If dteDiaryDate.Year = 1 Then
                    ' Year 1 means no diary date was given, so the first line's time is used.
                    dteDiaryDate = dteStartTime
                End If

                ' Get relevant rules.
                If eScheme = eFatigueScheme.STD Then
                    lstRules = _lstStdFatigueRules
                    lstCompanyRules = _lstCompanySTDRules
                Else
                    lstRules = _lstBFMFatigueRules
                    lstCompanyRules = _lstCompanyBFMRules
                End If

                ' Get the last 14 days work records.
                dtvWorkHours = GetWorkRecords(lDriverID, bIsCasual, dteStartTime, lTimeZoneID, 0, typConnection)

                If dtvWorkHours IsNot Nothing Then
                    dtvWorkHours.Table.Merge(dtvWorkDiaryLines.Table)
                    dtvWorkHours.Sort = "LineTime"

                    For iRuleNum = 0 To lstRules.Count - 1
                        If _bAbortProcessing Then Exit For

                        ' Validate rule.
                        typResult = ValidateRule(lstRules(iRuleNum), dtvWorkHours, dteDiaryDate, dteStartTime, typConnection)
                        ' Industry rules anchor the window at the diary date but raise breaches
                        ' only from the first line; company rules use the first line for both.
                        bValidDiary = typResult.ValidResult
                        If Not typResult.ValidResult Then
                            typRule = lstRules(iRuleNum)
                            bIsIndustryBreach = True
                            Exit For
                        End If
                    Next

                    ' Only check company rules if no industry breach.
                    If bValidDiary Then
                        For iRuleNum = 0 To lstCompanyRules.Count - 1
                            If _bAbortProcessing Then Exit For

                            ' Validate rule.
                            typResult = ValidateRule(lstCompanyRules(iRuleNum), dtvWorkHours, dteStartTime, dteStartTime, typConnection)
                            bValidDiary = typResult.ValidResult
                            If Not typResult.ValidResult Then
                                typRule = lstCompanyRules(iRuleNum)
                                bIsIndustryBreach = False
                                Exit For
                            End If
                        Next
                    End If
                End If

                Dim typValidationResults As ValidationResults = New ValidationResults(bValidDiary, typResult.BreachTime, typResult.Reason, typRule.ID, typRule.TimePeriod, _
                                                                                     bIsIndustryBreach, _bAbortProcessing)
                RaiseEvent FinishedWorkDiaryValidation(Me, typValidationResults)
                Return typValidationResults

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return New ValidationResults(False, Nothing, Nothing, 0, 0, False, True)
            End Try
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Get the daily long hour totals of a driver for the long hours period before a date.
    ''' </summary>
    ''' <param name="lDriverID">ID of driver.</param>
    ''' <param name="dteEffectiveDate">Date to check back from.</param>
    ''' <param name="lTimeZoneID">UI timezone of the date.</param>
    ''' <param name="lDriverTimeZoneID">UI timezone of driver.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>List of long hour class.</returns>
    ''' <remarks></remarks>
    Public Function GetDriverLongHours(ByVal lDriverID As Long, ByVal dteEffectiveDate As Date, ByVal lTimeZoneID As Long, ByVal lDriverTimeZoneID As Long, _
                                       ByVal typConnection As clsConnectionVars) As List(Of cls_LongHour)

        ' Returned empty when anything fails.
        Dim lstLongHours As New List(Of cls_LongHour)

        Try
            Dim dtvWorkHours As DataView
            Dim dteStartDate As Date
            Dim iNumDays As Integer, iIndex As Integer
            Dim typRule As New cls_TMS_FatigueRule

            InitialiseRules(typConnection)

            ' The date is moved into the driver's zone through UTC, to match the history rows.
            If lDriverTimeZoneID <> lTimeZoneID Then
                dteEffectiveDate = clsTimeZone.GetDateInUTC(dteEffectiveDate, lTimeZoneID, typConnection)
                dteEffectiveDate = clsTimeZone.GetFromUTCDate(dteEffectiveDate, lDriverTimeZoneID, typConnection)
            End If

            'Set processing flag to false.
            _bAbortProcessing = False
            _bLongBreachAtStart = False

            'Get dataview of work records
            dtvWorkHours = GetWorkRecords(lDriverID, False, dteEffectiveDate, lDriverTimeZoneID, 0, typConnection)

            If _bAbortProcessing Then Return lstLongHours

            ' Find the long hours rule.
            For iIndex = 0 To _lstBFMFatigueRules.Count - 1
                ' The first BFM rule with a long-hours limit sets the period.
                If _lstBFMFatigueRules(iIndex).MaxLongHours > 0 Then
                    typRule = _lstBFMFatigueRules(iIndex)
                    Exit For
                End If
            Next

            ' Integer assignment rounds: 168 hours gives 7 days.
            iNumDays = typRule.TimePeriod / 24

            ' Set beginning of period under consideration.
            dteStartDate = dteEffectiveDate.AddDays(iNumDays * -1)

            dtvWorkHours.RowFilter = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteStartDate)

            ' Reads 96 rows per day from the first row at or after the start. Seven days gives 672
            ' rows and seven totals, one per 24 hours from dteStartDate.
            lstLongHours = GetWorkingHours(dtvWorkHours, dteStartDate, iNumDays, 0, 96 * iNumDays, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstLongHours

    End Function

    ''' <summary>
    ''' Validate a specific rule.
    ''' </summary>
    ''' <param name="typRule">Fatigue rule to validate.</param>
    ''' <param name="dtvWorkHours">Dataview of working hours.</param>
    ''' <param name="dteStartDate">Date to process from.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Validation results, with breach date/time if applicable.</returns>
    ''' <remarks></remarks>
    Private Function ValidateRule(ByVal typRule As cls_TMS_FatigueRule, ByVal dtvWorkHours As DataView, ByVal dteStartDate As Date, ByVal dteTripStartDate As Date, _
                                  ByVal typConnection As clsConnectionVars, Optional bDoNotCountToEnd As Boolean = False, Optional ByVal bErrorOnlyAtEnd As Boolean = False) As cls_ValidationResults

        ' Checks one rule over the history and the rows being validated. The view must be sorted
        ' by LineTime with exactly one row per quarter hour, because row positions are used as
        ' time offsets throughout.
        Dim typResult As New cls_ValidationResults

        Try

            Dim lstRestBlocks As New List(Of DateTime)
            Dim lstBlockLengths As New List(Of Decimal)
            Dim iBlockEnd As Integer = -1
            Dim dteBlockEnd As Date
            Dim dteStartLastConsec As Date

            Dim iNumRestBlocks As Integer
            Dim iMinRestBlocks As Integer
            Dim decTotalRestHours As Decimal
            Dim decTotalWorkHours As Decimal
            Dim decCurrRestPeriod As Decimal
            Dim iIndex As Integer

            Dim bEndLastConsecFound As Boolean
            Dim decWorkFromLastRest As Decimal
            Dim iNightRestHours As Integer
            Dim decBlockLength As Decimal
            Dim dteCurrTime As Date
            Dim lstConsecutives As New List(Of Date)

            With _typFatigueSetup
                If typRule.NightRestFlag = 1 Then
                    ' Stored night-rest start minus finish, in hours, less one rest block; the
                    ' Integer assignment rounds it. A 14-hour gap with a 7-hour block gives 7.
                    ' This widens the 24-hour allowance used by the consecutive-day checks.
                    iNightRestHours = .StartNightRestHour.Subtract(.FinishNightRestHour).TotalHours - typRule.MinRestBlockLength
                End If

            End With

            ' A non-zero MaxLongHours marks a long-hours rule. It is judged on daily totals by
            ' ValidateLongHours, and bErrorOnlyAtEnd has no effect on it.
            If typRule.MaxLongHours > 0 Then

                Return ValidateLongHours(typRule, dtvWorkHours, dteStartDate, typConnection, bDoNotCountToEnd)

            Else

                ' Calculate minimum number of blocks.
                If typRule.MinRestBlockLength > 0 Then
                    ' Number of blocks the rule requires. Assigned to an Integer, so the quotient
                    ' is rounded: 24 hours of rest in 7-hour blocks gives 3. It stays 0 when the
                    ' rule has no block length, and then the block-count breach can never fire.
                    iMinRestBlocks = typRule.MinTotalRest / typRule.MinRestBlockLength
                End If

                ' Set filter to date range.
                dtvWorkHours.RowFilter = "LineTime > " & typConnection.dbcConnector.Date2RowFilter(dteStartDate.AddHours(-1 * typRule.TimePeriod))

                ' Step through only up to end of last working day that would be included in the time period.
                For iIndex = 0 To dtvWorkHours.Count - 1

                    If _bAbortProcessing Then Exit For

                    ' Calculate current index for checking consecutiveness.
                    If iIndex >= typRule.TimePeriod * 4 Then iBlockEnd = iIndex - (typRule.TimePeriod * 4)

                    ' If we have all the hours for the first day, set this flag to TRUE.
                    If iIndex = typRule.TimePeriod * 4 - 1 Then bEndLastConsecFound = True

                    dteCurrTime = dtvWorkHours(iIndex)("LineTime")

                    If bDoNotCountToEnd Then
                        ' Hours from the anchor date to this row. Trip plan generation passes
                        ' bDoNotCountToEnd, so a rule is only evaluated for one period after the
                        ' anchor, capped at 24 hours. Rows beyond that are not counted.
                        decCurrRestPeriod = dteCurrTime.Subtract(dteStartDate).TotalHours
                        ' Only apply rule for 1 time period - if we are doing a consecutive check then break when we reach the limit. 
                        If decCurrRestPeriod > typRule.TimePeriod Or decCurrRestPeriod > 24 Then
                            Exit For
                        End If
                    End If

                    ' Update total hours.
                    If dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                        ' Each row is a quarter hour. Work since the last rest grows with every
                        ' work row and is zeroed by any rest row, even one outside the night-rest
                        ' window.
                        decTotalWorkHours = decTotalWorkHours + 0.25
                        decWorkFromLastRest = decWorkFromLastRest + 0.25
                    Else
                        decTotalRestHours = decTotalRestHours + 0.25
                        decWorkFromLastRest = 0
                    End If

                    ' Break is only counted if it's night rest, where applicable.
                    If dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.No Then
                        ' For night-rest rules only rest rows inside the night window build a
                        ' block. A daytime rest row resets the run just as work does.
                        If typRule.NightRestFlag = 0 OrElse IsNightRest(dtvWorkHours(iIndex)("LineTime"), typConnection) Then
                            ' dteBlockEnd holds the time of the first row of the current
                            ' qualifying rest run.
                            If decBlockLength = 0 Then dteBlockEnd = dteCurrTime

                            decBlockLength = decBlockLength + 0.25

                            ' If the minimum block length is 15 minutes, each non-working period is a block.
                            If typRule.MinRestBlockLength = 0.25 Then
                                ' With 15-minute blocks every qualifying rest row is a block of
                                ' its own. Its time is recorded so it can be retired when it
                                ' leaves the window.
                                iNumRestBlocks = iNumRestBlocks + 1
                                lstRestBlocks.Add(dtvWorkHours(iIndex)("LineTime"))
                                lstBlockLengths.Add(0.25D)

                            ElseIf typRule.MinRestBlockLength > 0 And typRule.MinRestBlockLength = decBlockLength Then
                                ' Expected number of "blocks" counted, increase total hours.
                                iNumRestBlocks = iNumRestBlocks + 1
                                ' The run has just reached the block length, so the block is
                                ' counted. PopulateRestBlockEntries records every qualifying rest
                                ' row back to the oldest row still in the window, and appends the
                                ' run length, so the block can be retired as its rows drop out.
                                PopulateRestBlockEntries(iIndex, iBlockEnd + 1, dtvWorkHours, lstRestBlocks, lstBlockLengths, typRule.NightRestFlag, typConnection)

                                ' Check the maximum number of consecutive days worked (if relevant).
                                If dteStartLastConsec.Year > 1 Then
                                    ' From the second counted block on, the two block times are
                                    ' tested against 24 hours plus iNightRestHours. When the test
                                    ' passes, both go into lstConsecutives. The earlier one is
                                    ' added only once, so a chain of blocks is not listed twice.
                                    If dteBlockEnd.Subtract(dteStartLastConsec).TotalHours <= 24 + iNightRestHours Then
                                        If Not lstConsecutives.Contains(dteStartLastConsec) Then
                                            lstConsecutives.Add(dteStartLastConsec)
                                        End If

                                        lstConsecutives.Add(dteBlockEnd)
                                    End If
                                End If
                                ' Set the current blockStart to the start of the current block.
                                dteStartLastConsec = dteBlockEnd

                            ElseIf decBlockLength > typRule.MinRestBlockLength Then
                                ' Min block length does not divide equally into block length - increase total hours or add new block
                                If decBlockLength Mod typRule.MinRestBlockLength = 0 Then
                                    ' The run is an exact multiple of the block length (14 hours
                                    ' with 7-hour blocks), so a further block is counted and the
                                    ' last two recorded lengths are set to one block each.
                                    iNumRestBlocks = iNumRestBlocks + 1
                                    lstBlockLengths(lstBlockLengths.Count - 1) = typRule.MinRestBlockLength
                                    lstBlockLengths.Add(typRule.MinRestBlockLength)
                                Else
                                    ' Part-way to the next multiple, the extra quarter hour
                                    ' lengthens the last recorded block instead.
                                    lstBlockLengths(lstBlockLengths.Count - 1) += 0.25
                                End If

                                ' Every row of a longer run is recorded so it can be retired when
                                ' it leaves the window.
                                lstRestBlocks.Add(dtvWorkHours(iIndex)("LineTime"))
                            End If
                        Else
                            ' Night rest required and this is not a night rest.
                            decBlockLength = 0
                        End If
                    Else
                        ' No break.
                        decBlockLength = 0
                    End If

                    ' Check that total working hours don't exceed max.
                    If iBlockEnd >= 0 Then
                        ' The row leaving the window comes off the totals, which keeps them
                        ' covering exactly TimePeriod hours.
                        If dtvWorkHours(iBlockEnd)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                            decTotalWorkHours -= 0.25
                        Else
                            decTotalRestHours -= 0.25
                        End If

                        ' Blocks are recorded oldest first, so a retired rest row is always taken
                        ' from the block at index 0.
                        If lstRestBlocks.Contains(dtvWorkHours(iBlockEnd)("LineTime")) Then
                            lstRestBlocks.Remove(dtvWorkHours(iBlockEnd)("LineTime"))
                            lstBlockLengths(0) -= 0.25

                            ' Once the oldest block is shorter than a full block and the current
                            ' row is work, that block no longer counts. The block total drops by
                            ' one and its remaining rows are removed from the list.
                            If lstBlockLengths(0) < typRule.MinRestBlockLength And dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                                iNumRestBlocks -= 1
                                For index As Integer = (iBlockEnd + 1) To (iBlockEnd + (lstBlockLengths(0) * 4))
                                    If lstRestBlocks.Contains(dtvWorkHours(index)("LineTime")) Then lstRestBlocks.Remove(dtvWorkHours(index)("LineTime"))
                                Next
                                lstBlockLengths.RemoveAt(0)
                            End If

                            ' If the retired row is in the consecutive list, it is dropped when
                            ' the following row is work inside the night-rest window. Otherwise
                            ' the first entry is moved on to the following row.
                            If lstConsecutives.Contains(dtvWorkHours(iBlockEnd)("LineTime")) Then
                                If dtvWorkHours(iBlockEnd + 1)("WorkingFlag") = DBConnector.YesNoType.Yes And IsNightRest(dtvWorkHours(iBlockEnd + 1)("LineTime"), typConnection) Then
                                    lstConsecutives.Remove(dtvWorkHours(iBlockEnd)("LineTime"))
                                Else
                                    lstConsecutives(0) = dtvWorkHours(iBlockEnd + 1)("LineTime")
                                End If
                            End If
                        End If
                    End If

                    ' Update last restblock end.
                    If lstRestBlocks.Count > 0 Then typResult.EndLastRestBlock = lstRestBlocks(lstRestBlocks.Count - 1)

                    ' Populate result.
                    PopulateResult(typResult, dteCurrTime, iNumRestBlocks, iMinRestBlocks, decTotalRestHours, decTotalWorkHours, iIndex, typConnection)
                    ' PopulateResult runs on every row. When a breach returns, the result
                    ' therefore describes the window at the breaching row, and BreachTime is that
                    ' row's time.
                    typResult.WorkFromLastRest = decWorkFromLastRest

                    ' Only check once we are in the check period for trip plan / work diary.
                    If dteCurrTime >= dteTripStartDate And dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                        ' No countdown if we only want to check for breaches at the end of the limit.
                        If Not bErrorOnlyAtEnd Or bEndLastConsecFound Then
                            ' First rest is checked separately if sc => 0, to let BFM rules through, which only apply if you sign-on early in the day (by using near-day logic).
                            ' If signing-on as normal, then the day's work shouldn't count.
                            If typRule.HoursBeforeFirst > 0 And decTotalWorkHours > typRule.HoursBeforeFirst And iNumRestBlocks = 0 Then
                                ' Breaches are raised only on work rows at or after
                                ' dteTripStartDate; earlier history only feeds the totals. Here no
                                ' block has been counted yet, and work in the window already
                                ' exceeds HoursBeforeFirst. With bErrorOnlyAtEnd this check waits
                                ' for a full window.
                                typResult.Reason = eFatigueReason.FirstRestTooLate
                                Return typResult
                            ElseIf typRule.MinConsecutiveDays > 0 And lstConsecutives.Count = 0 AndAlso iIndex > (typRule.TimePeriod * 4) - ((24 - iNightRestHours) * 4) Then
                                ' If consecutive days are to be checked, then later, the night hours do not have to be worked.
                                If dteStartLastConsec.Year = 1 OrElse dteCurrTime.Subtract(dteBlockEnd).TotalHours > 24 + iNightRestHours Then
                                    ' No consecutive pair has been found past the window length
                                    ' less (24 - iNightRestHours) hours of rows. For a 168-hour
                                    ' rule with iNightRestHours 7 that is after row 604. It is
                                    ' reported only when no block has been counted, or the row is
                                    ' more than 24 + iNightRestHours hours after the last block's
                                    ' first row.
                                    typResult.Reason = eFatigueReason.NotConsecutive
                                    Return typResult
                                End If
                            End If
                        End If

                        ' The full-window checks run in a fixed order: total rest, then block
                        ' count, then consecutive days. Only the first failure is reported, so
                        ' reordering them changes the reason given.
                        If bEndLastConsecFound Then
                            ' Check if less than min rest total.
                            If decTotalRestHours < typRule.MinTotalRest Then
                                typResult.Reason = eFatigueReason.LessThanMinRest
                                Return typResult

                            ElseIf iNumRestBlocks < iMinRestBlocks Then
                                typResult.Reason = eFatigueReason.NotEnoughRestBlocks
                                Return typResult
                            ElseIf typRule.MinConsecutiveDays > 0 And lstConsecutives.Count < typRule.MinConsecutiveDays Then
                                If dteStartLastConsec.Year = 1 OrElse dteCurrTime.Subtract(dteBlockEnd).TotalHours > 24 + iNightRestHours Then
                                    typResult.Reason = eFatigueReason.NotConsecutive
                                    Return typResult
                                End If
                            End If
                        End If

                        ' Maximum work is checked on every work row from the check start, whether
                        ' or not the window is full yet.
                        If decTotalWorkHours > typRule.MaxWork Then
                            ' Check for max work.
                            typResult.Reason = eFatigueReason.OverMaxWorkHours
                            Return typResult

                        End If
                    End If
                Next

                ' Reached when no row returned a breach, including after leaving the loop early
                ' for bDoNotCountToEnd.
                typResult.ValidResult = True

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception stops the rest of this run. The result keeps ValidResult False.
            _bAbortProcessing = True
        End Try

        Return typResult

    End Function

    ''' <summary>
    ''' Clear all validation details from trip plan lines.
    ''' </summary>
    ''' <param name="dtvTripPlanLines">Data view.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub ClearValidationResults(ByVal dtvTripPlanLines As DataView, ByVal typConnection As clsConnectionVars)

        Dim iIndex As Integer

        ' Marks every line as complying and clears all breach details.
        Try
            For iIndex = 0 To dtvTripPlanLines.Count - 1
                dtvTripPlanLines(iIndex)("CompCompliesFlag") = DBConnector.YesNoType.Yes
                dtvTripPlanLines(iIndex)("CompliesFlag") = DBConnector.YesNoType.Yes
                dtvTripPlanLines(iIndex)("ComplyDesc") = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.Description)
                dtvTripPlanLines(iIndex)("ReasonID") = 0
                dtvTripPlanLines(iIndex)("ReasonDesc") = ""
                dtvTripPlanLines(iIndex)("RuleID") = 0
                dtvTripPlanLines(iIndex)("TimePeriod") = 0
                dtvTripPlanLines(iIndex)("BreachTime") = DBNull.Value
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Populate result of rule application.
    ''' </summary>
    ''' <param name="typResult">Validation class to populate.</param>
    ''' <param name="dteBreachTime">Datetime of breach.</param>
    ''' <param name="iNumBlocks">No. of rest blocks.</param>
    ''' <param name="iNumRequiredBlocks">No. of minimum rest required.</param>
    ''' <param name="decRestHours">Number of rest hours.</param>
    ''' <param name="decWorkHours">Number of work hours.</param>
    ''' <param name="iTimeIndex">Index of time period being processed.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub PopulateResult(ByVal typResult As cls_ValidationResults, _
                               ByVal dteBreachTime As Date, ByVal iNumBlocks As Integer, ByVal iNumRequiredBlocks As Integer, _
                               ByVal decRestHours As Decimal, ByVal decWorkHours As Decimal, ByVal iTimeIndex As Integer, _
                               ByVal typConnection As clsConnectionVars)


        Try
            ' Every call marks the result invalid. ValidateRule sets ValidResult True only after
            ' its loop completes.
            typResult.ValidResult = False
            typResult.BreachTime = dteBreachTime
            typResult.NumBlocks = iNumBlocks
            typResult.NumRequiredBlocks = iNumRequiredBlocks
            typResult.RestHours = decRestHours
            typResult.WorkHours = decWorkHours
            typResult.TimeIndex = iTimeIndex

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Check if date/time is night rest.
    ''' </summary>
    ''' <param name="dteTime">Date/time to check.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>TRUE if is, FALSE if not.</returns>
    ''' <remarks></remarks>
    Private Function IsNightRest(ByVal dteTime As Date, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            ' Night rest is always treated as a window crossing midnight, and only the time of day
            ' is compared. Any time at or after the start hour, or at or before the finish hour,
            ' qualifies. With 22:00 and 08:00, both 22:00 and 08:00 count.
            With _typFatigueSetup

                ' Check 1st day for time after start of night rest.
                If dteTime.TimeOfDay.CompareTo(.StartNightRestHour.TimeOfDay) >= 0 Then
                    Return True

                ElseIf dteTime.TimeOfDay.CompareTo(.FinishNightRestHour.TimeOfDay) <= 0 Then
                    Return True

                End If

            End With

            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Add details of rest occurring between work periods.
    ''' </summary>
    ''' <param name="iLastIndex">Index of end of rest block.</param>
    ''' <param name="iLowestIndex">Index of current working day.</param>
    ''' <param name="dtvWorkHours">Work hours.</param>
    ''' <param name="lstRestBlocks">List of rest blocks.</param>
    ''' <param name="lstBlockLengths">List of block lengths.</param>
    ''' <param name="ynNightRestFlag">Night rest flag.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub PopulateRestBlockEntries(ByVal iLastIndex As Integer, ByVal iLowestIndex As Integer, ByVal dtvWorkHours As DataView, _
                                         ByVal lstRestBlocks As List(Of DateTime), ByVal lstBlockLengths As List(Of Decimal), _
                                         ByVal ynNightRestFlag As DBConnector.YesNoType, ByVal typConnection As clsConnectionVars)

        ' Walks back from iLastIndex to iLowestIndex and stops at the first work row. For
        ' night-rest rules, rest rows outside the night window are skipped without ending the
        ' walk. Exactly one length is appended per call.
        Dim iIndex As Integer
        Dim decBlockLength As Decimal

        Try

            For iIndex = iLastIndex To iLowestIndex Step -1
                If dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                    Exit For
                ElseIf ynNightRestFlag = DBConnector.YesNoType.No OrElse IsNightRest(dtvWorkHours(iIndex)("LineTime"), typConnection) Then
                    ' All periods count except for night rest.
                    decBlockLength = decBlockLength + 0.25
                    lstRestBlocks.Add(dtvWorkHours(iIndex)("LineTime"))
                End If
            Next
            lstBlockLengths.Add(decBlockLength)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Validate long hours.
    ''' </summary>
    ''' <param name="typRule">Long hours fatigue rule.</param>
    ''' <param name="dtvWorkHours">DataView of work hours.</param>
    ''' <param name="dteTripStartDate">Current trip plan start date.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Cls_ValidationResults.</returns>
    ''' <remarks></remarks>
    Private Function ValidateLongHours(ByVal typRule As cls_TMS_FatigueRule, ByVal dtvWorkHours As DataView, ByVal dteTripStartDate As Date, _
                                       ByVal typConnection As clsConnectionVars, Optional bDoNotCountToEnd As Boolean = False) As cls_ValidationResults

        ' Slides a window of iNumDays whole days forward one quarter hour at a time. Each day in
        ' the window adds its work above LongHoursBaseFigure plus all its night work. With base
        ' 12, a 14-hour day with 3 hours at night adds 2 + 3 = 5.
        Dim typResult As New cls_ValidationResults
        Try
            Dim iNumDays As Integer
            Dim lstLongHours As List(Of cls_LongHour)
            Dim iLoop1 As Integer
            Dim iLoop2 As Integer
            Dim decWorkHours As Decimal
            Dim dteStartDate As Date
            Dim dteEarliestEnd As Date
            Dim iStartIndex As Integer = 0
            Dim tspDifference As TimeSpan
            ' The window is iNumDays * 96 quarter-hour rows: a 168-hour rule gives 7 days and 672
            ' rows.
            Dim iNumRestPeriods As Integer

            ' Array to store daily work totals.
            iNumDays = typRule.TimePeriod / 24

            ' Set index in work hours view.
            iNumRestPeriods = iNumDays * 96

            ' Set beginning of period under consideration.
            dteStartDate = dteTripStartDate.AddDays(iNumDays * -1)

            ' Set filter to date range.
            dtvWorkHours.RowFilter = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteStartDate)

            ' The last step ends at the last row of the view. With bDoNotCountToEnd it ends 24
            ' hours after trip start, or at the last row if that comes sooner.
            If bDoNotCountToEnd Then
                dteEarliestEnd = dteTripStartDate.AddHours(24)
                If dteEarliestEnd > dtvWorkHours(dtvWorkHours.Count - 1)("LineTime") Then
                    dteEarliestEnd = dtvWorkHours(dtvWorkHours.Count - 1)("LineTime")
                End If
            Else
                dteEarliestEnd = dtvWorkHours(dtvWorkHours.Count - 1)("LineTime")
            End If

            tspDifference = dteEarliestEnd.Subtract(dteTripStartDate)

            ' One step per quarter hour between trip start and that end. If the end is not after
            ' trip start the loop does not run, and the rule passes.
            For iLoop1 = 1 To tspDifference.TotalMinutes / 15

                If _bAbortProcessing Then Exit For

                ' Get list of long hours for this iteration.
                lstLongHours = GetWorkingHours(dtvWorkHours, dteStartDate, iNumDays, iStartIndex, iNumRestPeriods, typConnection)

                ' Add up total work.
                decWorkHours = 0
                For iLoop2 = 0 To lstLongHours.Count - 1

                    If lstLongHours(iLoop2).WorkHours > _typFatigueSetup.LongHoursBaseFigure Then
                        decWorkHours = decWorkHours + (lstLongHours(iLoop2).WorkHours - _typFatigueSetup.LongHoursBaseFigure)
                    End If

                    ' Night work counts in full, whatever the base figure.
                    decWorkHours = decWorkHours + lstLongHours(iLoop2).NightHours

                Next

                ' BreachTime is the end of the current window (its start plus iNumDays). The last
                ' day's totals are kept so the plan generator can judge whether rest there can
                ' reduce the excess.
                If decWorkHours > typRule.MaxLongHours Then
                    ' Breach.
                    typResult.BreachTime = dteStartDate.AddDays(iNumDays)
                    typResult.Reason = eFatigueReason.OverMaxLongHours
                    typResult.WorkHours = decWorkHours
                    typResult.ValidResult = False
                    typResult.LastNightHours = lstLongHours(lstLongHours.Count - 1).NightHours
                    typResult.LastWorkHours = lstLongHours(lstLongHours.Count - 1).WorkHours
                    Return typResult
                Else
                    ' Window start and row index move together by one quarter hour. This keeps
                    ' them aligned only while the view holds one row per quarter hour with no
                    ' gaps.
                    dteStartDate = dteStartDate.AddMinutes(15)
                    iStartIndex += 1
                End If
            Next

            ' If we got as far as here then the rule is compliant.
            typResult.ValidResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult

    End Function

    '///////////////////////////////////////////////////////////////////////////////
    '// Name: GetWorkingHours
    '//       
    '// Retrieves work hours for long hours check.  Values return are the value for
    '// the day - an array containing night hours and normal (long) work hours.
    '//		 
    '// This is for periods at least a day in length, to take into account the 
    '// work hours reduction for night work.
    '// 
    '//////////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Get working hours.
    ''' </summary>
    ''' <param name="dtvWorkHours">DataView of work hours.</param>
    ''' <param name="dteStartDate">Date to start calculating from.</param>
    ''' <param name="iNumDays">No. of days to process.</param>
    ''' <param name="iStartIndex">Index of data to begin check.</param>
    ''' <param name="iNumPeriods">No. of fifteen minute periods to include.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>List of long hour class.</returns>
    ''' <remarks></remarks>
    Private Function GetWorkingHours(ByVal dtvWorkHours As DataView, ByVal dteStartDate As Date, ByVal iNumDays As Integer, _
                                     ByVal iStartIndex As Integer, ByVal iNumPeriods As Integer, ByVal typConnection As clsConnectionVars) As List(Of cls_LongHour)

        ' Set all values for each day to zero.
        Dim lstLongHours As New List(Of cls_LongHour)
        Dim iLoop1 As Integer
        Dim iDayCount As Integer
        Try
            Dim dtePeriodFinish As Date

            dtePeriodFinish = dteStartDate.AddDays(iNumDays)

            ' One entry per day is created first, so days without work still come back with zero
            ' hours.
            For iLoop1 = 1 To iNumDays
                lstLongHours.Add(New cls_LongHour)
            Next

            ' Reads iNumPeriods rows by position from iStartIndex. Positions stand for quarter
            ' hours, so the view must be sorted with one row per quarter hour and no gaps.
            For iLoop1 = iStartIndex To iStartIndex + iNumPeriods - 1
                ' Move to the next day every 96 periods.
                If iLoop1 - iStartIndex >= 96 Then
                    ' Days are 24-hour slices counted from iStartIndex, not calendar days. With
                    ' iStartIndex 10, rows 10 to 105 are day 0 and row 106 starts day 1.
                    If (iLoop1 - iStartIndex) Mod 96 = 0 Then
                        iDayCount += 1
                    End If
                End If
                With dtvWorkHours(iLoop1)
                    If .Item("WorkingFlag") = DBConnector.YesNoType.Yes Then
                        lstLongHours(iDayCount).WorkHours += 0.25
                        ' Check to see if night work
                        If IsNightWork(.Item("LineTime"), typConnection) Then
                            lstLongHours(iDayCount).NightHours += 0.25
                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstLongHours

    End Function

    ''' <summary>
    ''' Check if date/time is night work.
    ''' </summary>
    ''' <param name="dteTime">Date/time to check.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>TRUE if is, FALSE if not.</returns>
    ''' <remarks></remarks>
    Private Function IsNightWork(ByVal dteTime As Date, ByVal typConnection As clsConnectionVars) As Boolean

        Dim tspTime As TimeSpan

        Try
            tspTime = dteTime.TimeOfDay

            With _typFatigueSetup

                ' Consider rules that do and do not straddle midnight separately.
                If .StartNightWorkHour.Hour > 12 Then
                    ' A start hour after noon means the window crosses midnight. With 22:00 to
                    ' 06:00, 23:00 and 05:45 are night work and 06:00 is not. In both branches the
                    ' start is inclusive and the finish exclusive.
                    If tspTime.CompareTo(.StartNightWorkHour.TimeOfDay) >= 0 Or tspTime.CompareTo(.FinishNightWorkHour.TimeOfDay) < 0 Then
                        Return True
                    End If
                Else
                    If tspTime.CompareTo(.StartNightWorkHour.TimeOfDay) >= 0 And tspTime.CompareTo(.FinishNightWorkHour.TimeOfDay) < 0 Then
                        Return True
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

#Region "Plan generation"


    '//////////////////////////////////////////////////////////////////////////////////
    '// Name: GenerateTripPlan
    '//		 Generates a trip plan based on the selected driver and start date.
    '//		 
    '//////////////////////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Generate trip plan from supplied driver information.
    ''' </summary>
    ''' <param name="dteTripStartDate">Start of the trip.</param>
    ''' <param name="lDriverID">ID of driver.</param>
    ''' <param name="bIsCasual">TRUE if is a casual driver.</param>
    ''' <param name="decTripLength">Length of trip (hours).</param>
    ''' <param name="eScheme">Selected Fatigue Scheme.</param>
    ''' <param name="sFromDepot"></param>
    ''' <param name="sDestDepot"></param>
    ''' <param name="lTimeZoneID">UI timezone of trip plan.</param>
    ''' <param name="lDriverTimeZoneID">UI timezone of driver</param>
    ''' <param name="lTripPlanID">ID of trip plan (if any).</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Public Sub GenerateTripPlan(ByVal dteTripStartDate As Date, ByVal lDriverID As Long, ByVal bIsCasual As Boolean, ByVal decTripLength As Decimal, _
                                    ByVal eScheme As eFatigueScheme, ByVal sFromDepot As String, ByVal sDestDepot As String, ByVal lTimeZoneID As Long, _
                                    ByVal lDriverTimeZoneID As Long, ByVal lTripPlanID As Long, ByVal typConnection As clsConnectionVars)

        ' Company rules replace the industry rules when any exist for the scheme. Industry rules
        ' are used only when the company list is empty.
        Try

            InitialiseRules(typConnection)

            Dim dtvWorkHours As DataView
            Dim dteTripFinishDate As Date
            Dim dtvTripPlan As DataView = New DataView()
            Dim dtvWorkDiaryBlank As DataView
            Dim lstRules As List(Of cls_TMS_FatigueRule)

            If lDriverTimeZoneID <> lTimeZoneID Then
                dteTripStartDate = clsTimeZone.ConvertDate(dteTripStartDate, lTimeZoneID, lDriverTimeZoneID, typConnection)
            End If
            dteTripFinishDate = dteTripStartDate.AddHours(decTripLength)

            'Set processing flag to false.
            _bAbortProcessing = False
            _bLongBreachAtStart = False

            'Get relevant rules.
            If eScheme = eFatigueScheme.STD Then
                lstRules = _lstCompanySTDRules
                If lstRules.Count = 0 Then lstRules = _lstStdFatigueRules
            Else
                lstRules = _lstCompanyBFMRules
                If lstRules.Count = 0 Then lstRules = _lstBFMFatigueRules
            End If

            'Get dataview of work records
            dtvWorkHours = GetWorkRecords(lDriverID, bIsCasual, dteTripStartDate, lDriverTimeZoneID, lTripPlanID, typConnection)

            If dtvWorkHours IsNot Nothing Then
                'Initialise return dataview, in UTC as it is easier to merge trip plan lines.
                dtvWorkDiaryBlank = InitialiseWorkDiaryView(typConnection)

                'Fill dataview with blank entries
                PopulateBlankDays(dtvWorkDiaryBlank, dteTripStartDate, dteTripFinishDate, typConnection, DBConnector.YesNoType.Yes)

                ' The trip span is filled as work; the generator then turns work into rest where
                ' the rules demand it.
                dtvWorkHours.Table.Merge(dtvWorkDiaryBlank.Table)

                dtvWorkHours.Sort = "LineTime"

                'Set filter so rules start from start of trip
                If GenerateTripPlanEntries(lstRules, dtvWorkHours, dteTripStartDate, typConnection) Then
                    dtvWorkHours.RowFilter = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteTripStartDate)

                    'The processing will generate entries unless an entire day can be worked - if the driver is resting at trip start date then change it to the next working day.
                    If dtvWorkHours(0)("WorkingFlag") = DBConnector.YesNoType.No Then
                        ' When the row at trip start is rest, the plan start moves to the first
                        ' work row.
                        For iIndex As Integer = 0 To dtvWorkHours.Count - 1
                            If dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                                dteTripStartDate = dtvWorkHours(iIndex)("LineTime")
                                Exit For
                            End If
                        Next
                    End If
                    dtvWorkHours.RowFilter = ""

                    ' Create trip plan dataview.
                    dtvTripPlan = PopulateTripPlanFromWorkDiary(dtvWorkHours, dteTripStartDate, sFromDepot, sDestDepot, typConnection)
                End If
            End If


            ' Raised whether or not a plan was produced; an empty view means none was.
            Dim typFatigueProcessorResults As FatigueProcessorResults = New FatigueProcessorResults(dtvTripPlan, _bAbortProcessing, False, _bLongBreachAtStart)
            RaiseEvent TripPlanGenerated(Me, typFatigueProcessorResults)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' dicDrivers maps each driver ID to that driver's time zone ID. History is read up to the trip
    ''' start in each driver's own zone, and once processing is aborted no further drivers are
    ''' added.
    ''' </summary>
    Public Sub GenerateDriverRankings(ByVal dicDrivers As Dictionary(Of Long, Long), ByVal dteUTCTripStartTime As Date, ByVal decTripLength As Decimal, _
                                      ByVal typConnection As clsConnectionVars)

        Dim dtvWorkHours As DataView
        Dim lDriverID As Long
        Dim dicDriverRankings As Dictionary(Of Long, cls_DriverRanking)
        Dim typDriverRanking As cls_DriverRanking
        Dim dteStartTime As Date
        Dim dteTripFinishTime As Date

        Try

            InitialiseRules(typConnection)

            dicDriverRankings = New Dictionary(Of Long, cls_DriverRanking)

            'Set processing flag to false.
            _bAbortProcessing = False


            For Each lDriverID In dicDrivers.Keys

                If _bAbortProcessing Then Exit For

                dteStartTime = clsTimeZone.GetFromUTCDate(dteUTCTripStartTime, dicDrivers(lDriverID), typConnection)

                'Work out Trip end
                dteTripFinishTime = dteStartTime.AddHours(decTripLength)

                'Get dataview of work records
                dtvWorkHours = GetWorkRecords(lDriverID, False, dteStartTime, dicDrivers(lDriverID), 0, typConnection)

                typDriverRanking = GenerateDriverRank(dtvWorkHours, dteStartTime, dteTripFinishTime, typConnection)

                If Not _bAbortProcessing Then
                    dicDriverRankings.Add(lDriverID, typDriverRanking)
                End If
            Next


            Dim typDriverRankingResults As DriverRankingResults = New DriverRankingResults(dicDriverRankings, _bAbortProcessing)
            RaiseEvent DriverRankingsGenerated(Me, typDriverRankingResults)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    '///////////////////////////////////////////////////////////////////////////////
    '// Name: GenerateTripPlanEntries
    '//       
    '// Generates entries for planning trip
    '//		 
    '// 
    '//////////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Generate trip plan entries for rule check.
    ''' </summary>
    ''' <param name="lstRules">Rules to apply.</param>
    ''' <param name="dtvWorkHours">Dataview of work hours.</param>
    ''' <param name="dteTripStartDate">Trip plan start date.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>True if processed without major error, otherwise false.</returns>
    ''' <remarks></remarks>
    Private Function GenerateTripPlanEntries(ByVal lstRules As List(Of cls_TMS_FatigueRule), ByVal dtvWorkHours As DataView, ByVal dteTripStartDate As Date, _
                                             ByVal typConnection As clsConnectionVars) As Boolean

        ' Start and length of the rest placed in the previous pass. They are used to detect a pass
        ' that would place the same rest again.
        Dim dtePrevRestTime As Date
        Dim decPrevRestLength As Decimal

        Try

            Dim lstRestLines As New List(Of cls_TripPlanRest)
            Dim typLastRestLine As cls_TripPlanRest
            Dim iIndex As Integer
            ' Anchor every rule is evaluated from. It only advances once no rule asks for rest.
            Dim dteApplyRuleFrom As Date = dteTripStartDate
            Dim bFinished As Boolean = True
            ' Latest row time touched by a placed rest. PopulateRestRow updates it by reference.
            Dim dteLastRestFinish As Date = dteApplyRuleFrom

            ' Do until all rules are applied.
            While bFinished

                ' bFinished is never set False, so the loop ends only through Exit While or one of
                ' the Returns.
                If _bAbortProcessing Then
                    Return False
                End If

                ' Do until no more rules to apply
                lstRestLines.Clear()
                typLastRestLine = Nothing

                ' Loop through rules.  If longest period in a rule's time period exceeds least rest, then go back to the start of the rules but take the start
                ' time for the rest block to the start of the time the previous break started.
                For iIndex = 0 To lstRules.Count - 1
                    ' Apply rules.
                    If lstRules(iIndex).MaxLongHours > 0 Then
                        ' Every rule yields a rest line. A RestLength of 0 means that rule needs
                        ' no rest from this anchor.
                        lstRestLines.Add(ApplyTripPlanLongHourRule(lstRules(iIndex), dtvWorkHours, dteApplyRuleFrom, dteTripStartDate, typConnection))
                    Else
                        lstRestLines.Add(ApplyTripPlanRule(lstRules(iIndex), dtvWorkHours, dteApplyRuleFrom, dteTripStartDate, typConnection))
                    End If
                    If _bAbortProcessing Then Return False
                Next

                ' Evaluate rest blocks.  

                ' First, find first rule that would be breached.
                For iIndex = 0 To lstRestLines.Count - 1
                    If lstRestLines(iIndex).RestLength > 0 Then
                        ' The rest that starts earliest wins, because placing it changes the
                        ' history that every later rule sees.
                        If typLastRestLine Is Nothing OrElse lstRestLines(iIndex).StartTime < typLastRestLine.StartTime Then
                            typLastRestLine = lstRestLines(iIndex)
                        End If
                    End If
                Next

                ' Need to check loop isn't endless - default value of rest line entries is zero.
                If typLastRestLine IsNot Nothing Then
                    With typLastRestLine
                        ' A rest with the same start and length as the last pass means the
                        ' previous placement did not clear the breach. The pass stops with a
                        ' message instead of repeating forever. Rests placed before a time are
                        ' exempt from this test.
                        If Not .ApplyRestBeforeTime AndAlso dtePrevRestTime.Year > 1 AndAlso dtePrevRestTime = .StartTime AndAlso decPrevRestLength = .RestLength Then
                            typConnection.chlHandler.MLMsg_Handler("clsFatigueProcessor_1", MsgBoxStyle.Exclamation)
                            Return False
                        End If
                    End With

                    ' Populate work diary with breach.
                    bFinished = True

                    With typLastRestLine
                        ' Find breach time index.
                        dtvWorkHours.RowFilter = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteTripStartDate)

                        ' Finds the rest's row among rows from trip start: FinishTime for rests
                        ' placed backwards, otherwise StartTime. If it is not found, it lies
                        ' outside the trip rows and generation stops.
                        For iIndex = 0 To dtvWorkHours.Count - 1
                            If .ApplyRestBeforeTime Then
                                If dtvWorkHours(iIndex)("LineTime") = .FinishTime Then Exit For
                            Else
                                If dtvWorkHours(iIndex)("LineTime") = .StartTime Then Exit For
                            End If
                        Next

                        If iIndex >= dtvWorkHours.Count Then
                            typConnection.chlHandler.MLMsg_Handler("clsFatigueProcessor_1", MsgBoxStyle.Exclamation)
                            Return False
                        End If

                        decPrevRestLength = typLastRestLine.RestLength

                        ' Work rows become rest in the shared view, so the next pass validates
                        ' every rule against the amended plan.
                        PopulateRestRow(dtvWorkHours, dteTripStartDate, typLastRestLine, iIndex, dteLastRestFinish, typConnection)

                        dtePrevRestTime = typLastRestLine.StartTime
                    End With
                Else
                    ' If reached limit, and we have processed everything, then no point in proceeding (stops infinite loop).
                    If dteApplyRuleFrom = dteLastRestFinish Then
                        ' No rule needs rest and the anchor has already reached the last rest end,
                        ' so the plan is complete.
                        Exit While
                    End If

                    ' This sets the default length to be added to the next rest - if multiple work days then assume they sign-on early(ish) on the subsequent day.
                    If dteLastRestFinish.Subtract(dteApplyRuleFrom).TotalHours > 9 Then
                        ' Moves the anchor toward the last rest end in 9-hour steps, or straight
                        ' to it when 9 hours or less remain. With anchor 06:00 and last rest end
                        ' 20:00, the next anchor is 15:00.
                        dteApplyRuleFrom = dteApplyRuleFrom.AddHours(9)
                    Else
                        dteApplyRuleFrom = dteLastRestFinish
                    End If
                    bFinished = True
                End If
            End While


            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Apply Trip Plan rule.
    ''' </summary>
    ''' <param name="typRule">Trip plan fatigue rule.</param>
    ''' <param name="dtvWorkHours">DataView of work hours.</param>
    ''' <param name="dteStartDate"></param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Trip plan rest line.</returns>
    ''' <remarks></remarks>
    Private Function ApplyTripPlanRule(ByVal typRule As cls_TMS_FatigueRule, ByVal dtvWorkHours As DataView, ByVal dteStartDate As Date, ByVal dteTripStartDate As Date, _
                                       ByVal typConnection As clsConnectionVars) As cls_TripPlanRest

        ' A line left at its defaults (RestLength 0) means no rest is needed for this rule, or the
        ' run was aborted.
        Dim typNewRestLine As New cls_TripPlanRest
        Try
            ' Validate and apply rule if applicable.  If validation shows breach then create rest line.
            ' Get result.
            Dim typResult As cls_ValidationResults
            Dim bProcessed As Boolean = False
            ' bDoNotCountToEnd limits the check to one period after dteStartDate, at most 24
            ' hours, so each pass repairs only the next breach.
            typResult = ValidateRule(typRule, dtvWorkHours, dteStartDate, dteTripStartDate, typConnection, True)

            ' If breach has occurred then try to correct it.
            If Not typResult.ValidResult And Not _bAbortProcessing Then
                With typResult

                    ' Copy the essentials for the rest.
                    typNewRestLine.FatigueRule = typRule
                    ' Blocks still short. This can be 0 or negative when the block count is not
                    ' the cause.
                    typNewRestLine.NumPeriods = typResult.NumRequiredBlocks - typResult.NumBlocks
                    typNewRestLine.StartTime = typResult.BreachTime

                    Select Case typResult.Reason
                        Case eFatigueReason.FirstRestTooLate
                            ' As per spec - first rest can be taken towards end of allowed work day (24 hours length).  1 rest block.
                            typNewRestLine.RestLength = typRule.MinRestBlockLength
                            ' One block at the breach time, with merging, so rest already present
                            ' counts toward it. StartTime is not moved back for this reason.
                            typNewRestLine.AllowMerge = True

                        Case eFatigueReason.NotEnoughRestBlocks
                            ' According to the spec it is possible to add different length breaks during one day of rest.
                            ' For now, the processor will make all blocks the same length during a day.
                            ' This is because a limit on the number of block lengths required in a limited period would require
                            ' looping back over some of the work periods - taking into account rest periods that had already been
                            ' added in the previous trial.  It is possible, but would need some complicated logic.
                            typNewRestLine.RestLength = typRule.MinRestBlockLength * (typResult.NumRequiredBlocks - typResult.NumBlocks)
                            ' With 3 blocks of 7 hours required and 1 counted, this gives 14
                            ' hours.
                            typNewRestLine.AllowMerge = True
                            bProcessed = True

                        Case eFatigueReason.NotConsecutive
                            ' Check if min days without consecutive day worked for, differentiated for BFM and STD rule.
                            If typResult.BreachTime.Subtract(typResult.EndLastRestBlock).TotalHours > 24 Then
                                ' More than 24 hours since the last rest block needs the full
                                ' MinConsecutiveDays blocks; otherwise the last block counts as
                                ' one of them. For 2 days with 7-hour blocks this gives 14 or 7
                                ' hours.
                                typNewRestLine.NumPeriods = typRule.MinConsecutiveDays
                            Else
                                typNewRestLine.NumPeriods = typRule.MinConsecutiveDays - 1
                            End If
                            typNewRestLine.RestLength = typRule.MinRestBlockLength * typNewRestLine.NumPeriods
                            typNewRestLine.ConsecutiveRest = True

                        Case eFatigueReason.OverMaxWorkHours
                            ' For 15-minute-block rules only the shortfall in total rest is added:
                            ' MinTotalRest 1 with 0.75 taken gives 0.25.
                            If typRule.MinRestBlockLength = 0.25 Then
                                ' If the rest block block length is 15 minutes, if the minimum rest is not there add it on.
                                typNewRestLine.RestLength = typRule.MinTotalRest - .RestHours
                            Else
                                typNewRestLine.AllowMerge = True
                                ' Apply new rest.
                                If .NumRequiredBlocks - .NumBlocks <= 0 Then
                                    ' Check that rest for all days is actually required - if the only issue is continuous hours without an important day rest.
                                    If .BreachTime.Subtract(.EndLastRestBlock).TotalHours > typRule.MaxWork Then  'Means breach is because of the days work, not the spread of rest.
                                        ' Blocks are complete and more than MaxWork hours have
                                        ' passed since the last rest block, so one block is
                                        ' enough.
                                        typNewRestLine.RestLength = typRule.MinRestBlockLength
                                    Else
                                        ' Otherwise enough rest is added to bring the period's
                                        ' work down to MaxWork, placed without merging: 24 - 6
                                        ' rest - 12 max work = 6 hours.
                                        typNewRestLine.RestLength = typRule.TimePeriod - .RestHours - typRule.MaxWork
                                        typNewRestLine.AllowMerge = False
                                    End If
                                Else
                                    typNewRestLine.RestLength = (.NumRequiredBlocks - .NumBlocks) * typRule.MinRestBlockLength
                                End If
                            End If

                        Case Else
                            ' Standard total rest.
                            If typRule.MinRestBlockLength > 0.25 Then
                                If .NumRequiredBlocks - .NumBlocks = 0 Then
                                    ' No blocks short, so one block is added.
                                    typNewRestLine.RestLength = typRule.MinRestBlockLength
                                Else
                                    typNewRestLine.RestLength = (.NumRequiredBlocks - .NumBlocks) * typRule.MinRestBlockLength
                                End If
                            Else
                                ' For 15-minute blocks this adds the shortfall in total rest.
                                typNewRestLine.RestLength = typRule.MinTotalRest - .RestHours
                            End If
                            typNewRestLine.AllowMerge = False
                            bProcessed = True

                    End Select

                    ' Adjust start time if applicable.
                    If bProcessed Then
                        ' Only NotEnoughRestBlocks and the default case are shifted so the rest
                        ' ends at the breach time. A breach at 18:00 with 7 hours gives 11:00, but
                        ' never earlier than trip start.
                        typNewRestLine.StartTime = typNewRestLine.StartTime.AddHours(typNewRestLine.RestLength * -1)
                        ' Check that start time is not before trip plan start.
                        If typNewRestLine.StartTime < dteTripStartDate Then
                            ' Set start to sign on (or earliest start).
                            typNewRestLine.StartTime = dteTripStartDate
                        End If
                    End If
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _bAbortProcessing = True
        End Try

        Return typNewRestLine

    End Function

    ''' <summary>
    ''' Add rest row to work diary data view.
    ''' </summary>
    ''' <param name="dtvWorkHours">Work diary.</param>
    ''' <param name="dteTripStart"></param>
    ''' <param name="typTripPlanRest">Rest row details to add.</param>
    ''' <param name="iTimeIndex">Index of work diary where change has occurred.</param>
    ''' <param name="dteLastRestEnd">Estimated end of last rest period.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub PopulateRestRow(ByVal dtvWorkHours As DataView, ByVal dteTripStart As Date, ByVal typTripPlanRest As cls_TripPlanRest, _
                                ByVal iTimeIndex As Integer, ByRef dteLastRestEnd As Date, _
                                ByVal typConnection As clsConnectionVars)
        Try

            Dim iIndex As Integer
            Dim dteFinishWork As Date, dteAlterTo As Date
            Dim decBreak As Decimal
            Dim drwNewRow As DataRow
            Dim dteCurrTime As Date

            With typTripPlanRest

                ' A single quarter-hour rest always converts work and is never absorbed by rest
                ' already there.
                If .RestLength = 0.25 Then
                    .AllowMerge = False
                End If

                ' Check if at end of processing.
                dteFinishWork = dtvWorkHours(dtvWorkHours.Count - 1)("LineTime")

                ' Night Rest
                If .FatigueRule.NightRestFlag = 1 Then
                    ' iTimeIndex is the last period to signify a breach.  Make sure the rest block does not end before the night rest period begins.
                    AddNightRest(dtvWorkHours, dteTripStart, typTripPlanRest, iTimeIndex, dteLastRestEnd, typConnection)
                    ' Night-rest rules are placed entirely by AddNightRest, and none of the steps
                    ' below apply to them.
                    Exit Sub
                End If

                ' Adjust last and not before the start of the rest
                If iTimeIndex > 2 And Not typTripPlanRest.ApplyRestBeforeTime Then
                    ' Moves back TimeBeforeRest hours (four rows per hour) so the rest starts
                    ' before the breach.
                    iTimeIndex -= (_typFatigueSetup.TimeBeforeRest * 4)
                    If iTimeIndex > 1 Then
                        ' If any of the three rows ending here is rest, the new rest starts at the
                        ' first row of that rest run and continues it.
                        For iIndex = iTimeIndex To iTimeIndex - 2 Step -1
                            If dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.No Then
                                iTimeIndex = GetBlockStart(dtvWorkHours, iIndex, typConnection)
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Moving back can pass the first row, so the index is clamped to it.
                If iTimeIndex < 0 Then iTimeIndex = 0
                iIndex = iTimeIndex
                dteCurrTime = dtvWorkHours(iTimeIndex)("LineTime")
                decBreak = .RestLength

                ' Places the rest one quarter at a time. Work rows become rest, and past the last
                ' row new rest rows are appended. Existing rest rows reduce the remaining break,
                ' and RestLength with it, only when merging is allowed; otherwise they are stepped
                ' over.
                Do While decBreak > 0
                    If dteCurrTime > dteLastRestEnd Then dteLastRestEnd = dteCurrTime

                    If dtvWorkHours.Count <= iIndex Then
                        drwNewRow = dtvWorkHours.Table.NewRow
                        drwNewRow("LineTime") = dteCurrTime
                        drwNewRow("WorkingFlag") = DBConnector.YesNoType.No
                        dtvWorkHours.Table.Rows.Add(drwNewRow)
                        dtvWorkHours.Table.AcceptChanges()
                        decBreak -= 0.25
                    ElseIf dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                        dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.No
                        decBreak -= 0.25
                    ElseIf .AllowMerge Then
                        decBreak = decBreak - 0.25 ' if the old rest works fine this one won't be added
                        .RestLength -= 0.25
                    End If

                    ' Rests placed before a time walk backwards from their row; all others walk
                    ' forwards.
                    If typTripPlanRest.ApplyRestBeforeTime Then
                        iIndex -= 1
                        dteCurrTime = dteCurrTime.AddMinutes(-15)
                        If iIndex < 0 And decBreak > 0 Then
                            ' The rows ran out before the rest was fully placed, so the breach
                            ' cannot be repaired after trip start.
                            _bLongBreachAtStart = True
                            Exit Do
                        End If
                    Else
                        iIndex += 1
                        dteCurrTime = dteCurrTime.AddMinutes(15)
                    End If
                Loop

                ' Add work day entries if required.
                If .RestLength > 0 Then
                    ' RestLength now counts only the work actually displaced, and as much work is
                    ' appended after the last row: 7 hours adds 28 rows.
                    dteAlterTo = dteFinishWork.AddHours(.RestLength)
                    PopulateBlankDays(dtvWorkHours, dteFinishWork.AddMinutes(15), dteAlterTo.AddMinutes(15), typConnection, DBConnector.YesNoType.Yes)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Add night rest to work diary data view.
    ''' </summary>
    ''' <param name="dtvWorkHours">Work diary.</param>
    ''' <param name="dteTripStart"></param>
    ''' <param name="typTripPlanRest">Rest row details to add.</param>
    ''' <param name="iTimeIndex">Index of work diary where change has occurred.</param>
    ''' <param name="dteLastRestEnd">Estimated end of last rest period.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub AddNightRest(ByVal dtvWorkHours As DataView, ByVal dteTripStart As Date, ByVal typTripPlanRest As cls_TripPlanRest, _
                             ByVal iTimeIndex As Integer, ByRef dteLastRestEnd As Date, ByVal typConnection As clsConnectionVars)

        ' Places rest for night-rest rules. The row filter is cleared first, so every index below
        ' refers to the whole sorted view, history included.
        Dim iIndex As Integer
        Dim dteFinishWork As Date, dteAlterTo As Date
        Dim iRestPeriod As Integer
        Dim dteTimeToCheck As Date
        Dim decCurrRest As Decimal

        Try
            'Clear filter (if set) for work hours.
            dtvWorkHours.RowFilter = ""

            ' Check if at end of processing.
            dteFinishWork = dtvWorkHours(dtvWorkHours.Count - 1)("LineTime")

            ' Normal validation of rule takes place between 2 times - the result gives the first and last working periods involved.
            ' Trip plan generator applies the new rest before the occurrence of the breach, so we need to find the start of the last night rest period in the sequence.
            ' First, the working off period has to be added, which must be added from the start of the first non-rest block as this is after the actual breach time from the
            ' validation method.
            ' Once this has happened there should be at least one night rest period.  The first astronomical night rest period earlier than the breach time must be found.
            With typTripPlanRest

                dteTimeToCheck = .StartTime
                iRestPeriod = .NumPeriods

                ' Get index of the rest start time.
                iTimeIndex = GetTimeIndex(dteTimeToCheck, dtvWorkHours, typConnection)

                ' If StartTime is not in the view, nothing is placed.
                If iTimeIndex = -1 Then Exit Sub

                If .ConsecutiveRest And IsNightRest(dteTimeToCheck, typConnection) Then
                    ' If the rest is taken for complying with the consecutive rule, then there has to be one night rest day.
                    ' If the start of the block is not a rest then find the nearest night rest block.
                    If IsNightRest(dteTimeToCheck, typConnection) And dtvWorkHours(iTimeIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                        ' If night rest required and start of possible rest block is work, then we need to work off days to complete the day of overnight rest.
                        If dteTimeToCheck.Hour <= 12 Then
                            ' A start at or before noon moves back one block length of rows.
                            iTimeIndex -= (.FatigueRule.MinRestBlockLength * 4)
                        End If

                        ' Add night work off.
                        decCurrRest = ApplyRestBreak(dtvWorkHours, iTimeIndex, iTimeIndex + .FatigueRule.MinRestBlockLength * 4, typConnection)

                        ' Adjust remainder (if required) in usual manner.
                        .RestLength -= (.RestLength - decCurrRest)
                        ' The line above sets RestLength to decCurrRest, the hours of work
                        ' actually turned into rest: 7 hours asked with 5 of work converted gives
                        ' 5. One period of the rest is now used.
                        iRestPeriod -= 1
                    End If
                End If

                ' Step through each day, taking into account the night rest flag.
                If iRestPeriod > 0 Then
                    ' Walks back from the rest start, looking for night-rest rows. The walk stops
                    ' before trip start plus (block length - 1) hours.
                    For iIndex = iTimeIndex To 0 Step -1
                        ' Check for new day.
                        If dtvWorkHours(iIndex)("LineTime") < dteTripStart.AddHours(.FatigueRule.MinRestBlockLength - 1) Then Exit For

                        ' When this night already holds a full block, the index jumps back 96 rows
                        ' (one day) so the block is not placed twice.
                        If IsNightRest(dtvWorkHours(iIndex)("LineTime"), typConnection) Then
                            ' No. of rest hours for condition met.
                            ' Get index of where a block of periods can be added.
                            If Not HasNightRest(iIndex, dtvWorkHours, typTripPlanRest.FatigueRule.MinRestBlockLength, typConnection) Then
                                ' Places the block RestLength hours before this night row.
                                iTimeIndex = iIndex - (.RestLength * 4)
                                If iTimeIndex > 0 Then
                                    ' Only apply rule if night work off can be added either partially or wholly.
                                    If IsNightRest(dtvWorkHours(iIndex)("LineTime"), typConnection) Then
                                        decCurrRest += ApplyRestBreak(dtvWorkHours, iTimeIndex, iTimeIndex + .FatigueRule.MinRestBlockLength * 4, typConnection)

                                        ' Adjust remainder (if required) in usual manner.
                                        .RestLength -= (.RestLength - decCurrRest)
                                        ' decCurrRest accumulates, so RestLength becomes the total
                                        ' work converted over all blocks placed.
                                        iRestPeriod -= 1
                                    End If
                                End If
                            Else
                                ' Block of night rest is already there, avoid endless loop.
                                iIndex -= 96
                            End If
                            ' If not a night rest period, check that there is a night rest taken, and if so, there is no point in checking any further.
                        ElseIf IsNightRest(dtvWorkHours(iIndex)("LineTime"), typConnection) Then
                            iTimeIndex = iIndex - (.RestLength * 4)
                            If iTimeIndex > 0 Then
                                Exit For
                            End If
                        End If

                        ' Stops once every period has been placed.
                        If iRestPeriod = 0 Or iIndex < 0 Then Exit For
                    Next
                End If

                ' Add work day entries if required.
                If .RestLength > 0 Then
                    ' Appends as much work after the last row as the rest displaced.
                    dteAlterTo = dteFinishWork.AddHours(.RestLength)
                    PopulateBlankDays(dtvWorkHours, dteFinishWork.AddMinutes(15), dteAlterTo.AddMinutes(15), typConnection, DBConnector.YesNoType.Yes)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the position of the last row whose time equals dteTime exactly, or -1 when no row
    ''' matches.
    ''' </summary>
    Private Function GetTimeIndex(ByVal dteTime As Date, ByVal dtvWorkHours As DataView, ByVal typConnection As clsConnectionVars) As Integer

        Dim iTimeIndex As Integer = -1

        Try
            For iIndex As Integer = 0 To dtvWorkHours.Count - 1
                'This HAS to be = rather than compare index values (or at least have some equals tolerance...
                'tried the latter html an fatigue project but caused day increment issues.
                If dtvWorkHours(iIndex)("LineTime") = dteTime Then
                    iTimeIndex = iIndex
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return iTimeIndex

    End Function

    ''' <summary>
    ''' True once a run of rest rows reaches decNumRestHours; any work row resets the run. An
    ''' exception returns False.
    ''' </summary>
    Private Function HasNightRest(ByVal iTimeIndex As Integer, ByVal dtvWorkHours As DataView, ByVal decNumRestHours As Decimal, ByVal typConnection As clsConnectionVars) As Boolean

        Dim decCurrRest As Decimal

        Try

            Dim iNightRestHours As Integer
            Dim iCurrentIndex As Integer

            'Check how long a rest period is in hours.
            With _typFatigueSetup
                iNightRestHours = (iTimeIndex - (.FinishNightRestHour.AddDays(1).Subtract(.StartNightRestHour).TotalHours * 4))
            End With

            For iCurrentIndex = iTimeIndex To iNightRestHours Step -1
                If dtvWorkHours(iCurrentIndex)("WorkingFlag") = 0 Then
                    decCurrRest += 0.25

                    If decCurrRest >= decNumRestHours Then
                        Return True
                    End If
                Else
                    decCurrRest = 0
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GoTo EndFunction
        End Try

        Return False

EndFunction:

        Return False

    End Function

    ''' <summary>
    ''' Turns rows iStartIndex to iLastIndex, both inclusive, into rest, appending rows past the end
    ''' of the view. Returns only the hours that were work before.
    ''' </summary>
    Private Function ApplyRestBreak(ByVal dtvWorkHours As DataView, ByVal iStartIndex As Integer, ByVal iLastIndex As Integer, ByVal typConnection As clsConnectionVars) As Decimal

        Dim decCurrRest As Decimal

        Try

            Dim iCurrentIndex As Integer
            Dim drwNewRow As DataRow = Nothing
            Dim dteCurrTime As Date = dtvWorkHours(iStartIndex)("LineTime")

            For iCurrentIndex = iStartIndex To iLastIndex

                ' Set to rest to end of current day.
                If dtvWorkHours.Count <= iCurrentIndex Then
                    drwNewRow = dtvWorkHours.Table.NewRow
                    drwNewRow("LineTime") = dteCurrTime
                    drwNewRow("WorkingFlag") = DBConnector.YesNoType.No
                    dtvWorkHours.Table.Rows.Add(drwNewRow)
                    dtvWorkHours.Table.AcceptChanges()
                Else
                    If dtvWorkHours(iCurrentIndex)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                        decCurrRest += 0.25
                    End If
                    dtvWorkHours(iCurrentIndex)("WorkingFlag") = DBConnector.YesNoType.No
                End If
                dteCurrTime = dteCurrTime.AddMinutes(15)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decCurrRest

    End Function

    ''' <summary>
    ''' Get start index of block.
    ''' </summary>
    ''' <param name="dtvWorkHours">Work diary.</param>
    ''' <param name="iTimeIndex">Current index, presumed to be in block.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Start index.</returns>
    ''' <remarks></remarks>
    Private Function GetBlockStart(ByVal dtvWorkHours As DataView, ByVal iTimeIndex As Integer, ByVal typConnection As clsConnectionVars, Optional bIsNightRest As Boolean = False) As Integer

        ' Get start of block (current or add) to take into account, where 2 blocks of rest are needed, before the night period application. 
        Dim iBlockStart As Integer

        Try

            ' Walks back while rows are rest and returns the earliest one. With bIsNightRest the
            ' walk also stops at the first rest row outside the night window, after recording it.
            For iIndex As Integer = iTimeIndex To 0 Step -1
                If dtvWorkHours(iIndex)("WorkingFlag") = DBConnector.YesNoType.No Then
                    iBlockStart = iIndex
                    ' Is it a legal rest day - if implementing rules for cumulative, the day length rule needs to be satisfied first?
                    If bIsNightRest Then
                        If Not IsNightRest(dtvWorkHours(iIndex)("LineTime"), typConnection) Then Exit For
                    End If
                Else
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return iBlockStart

    End Function

    ''' <summary>
    ''' Apply Trip Plan rule.
    ''' </summary>
    ''' <param name="typRule">Fatigue rule to apply rule for.</param>
    ''' <param name="dtvWorkHours">DataView of work hours.</param>
    ''' <param name="dteStartDate"></param>
    ''' <param name="dteTripStartDate">When trip plan begins.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Trip Plan rest line.</returns>
    ''' <remarks></remarks>
    Private Function ApplyTripPlanLongHourRule(ByVal typRule As cls_TMS_FatigueRule, ByVal dtvWorkHours As DataView, ByVal dteStartDate As Date, ByVal dteTripStartDate As Date, _
                                               ByVal typConnection As clsConnectionVars) As cls_TripPlanRest

        ' Turns a long-hours breach into a rest that ends at the breach and is placed backwards
        ' from it.
        Dim typNewRestLine As New cls_TripPlanRest

        Try

            ' Validate and apply rule if applicable.  If validation shows breach then create rest line.
            ' Get result.
            Dim typResult As cls_ValidationResults = ValidateLongHours(typRule, dtvWorkHours, dteStartDate, typConnection, True)

            ' If breach has occurred then try to correct it.
            If Not typResult.ValidResult Then

                ' The last day has no night work and no work above the base figure, so its hours
                ' add nothing to the long-hours total. Generation stops, and the breach is flagged
                ' as lying at the start.
                If typResult.LastNightHours = 0 AndAlso typResult.LastWorkHours <= _typFatigueSetup.LongHoursBaseFigure Then
                    ' If the breach occurs with no overnight hours as well as no work hours and the last overnight rest

                    _bAbortProcessing = True
                    _bLongBreachAtStart = True
                End If
                ' The rest equals the excess: 80 long hours against a maximum of 72 gives 8 hours.
                typNewRestLine.RestLength = typResult.WorkHours - typRule.MaxLongHours
                typNewRestLine.AllowMerge = False

                ' Copy the essentials for the rest.
                typNewRestLine.FatigueRule = typRule

                ' Set start time.
                typNewRestLine.StartTime = typResult.BreachTime.AddHours(typNewRestLine.RestLength * -1)

                ' Adjust start time to account for long hours base figure if not a night day.
                typNewRestLine.FinishTime = typResult.BreachTime

                ' Looks up the breach row itself. The filter is cleared again below because the
                ' same view is used by every rule.
                dtvWorkHours.RowFilter = "LineTime = " & typConnection.dbcConnector.Date2RowFilter(typResult.BreachTime)

                ' The breach row is rest and falls outside night work.
                If dtvWorkHours.Count > 0 AndAlso dtvWorkHours(0)("WorkingFlag") = 0 AndAlso Not IsNightWork(dtvWorkHours(0)("LineTime"), typConnection) Then

                    If typResult.LastWorkHours < _typFatigueSetup.LongHoursBaseFigure Then
                        With _typFatigueSetup.FinishNightWorkHour
                            typNewRestLine.FinishTime = New DateTime(typResult.BreachTime.Year, typResult.BreachTime.Month, typResult.BreachTime.Day, .Hour, .Minute, 0)
                        End With

                        ' The rest ends one row before the night-work finish hour on the breach
                        ' date: 05:45 when night work ends at 06:00.
                        typNewRestLine.FinishTime = typNewRestLine.FinishTime.AddMinutes(-15)

                        ' Check that start time is not before trip plan start.
                        If typNewRestLine.FinishTime < dteTripStartDate Then
                            ' That end would fall before the trip starts, so the rest cannot be
                            ' placed.
                            _bAbortProcessing = True
                            _bLongBreachAtStart = True
                        Else
                            typNewRestLine.StartTime = typNewRestLine.FinishTime.AddHours(typNewRestLine.RestLength * -1)
                        End If
                    End If

                Else
                    ' A quarter-hour excess is doubled to half an hour. PopulateRestRow turns off
                    ' merging only for rests of exactly 0.25 hours.
                    If typNewRestLine.RestLength = 0.25 Then typNewRestLine.RestLength += 0.25

                End If

                dtvWorkHours.RowFilter = ""

                ' Switch flag to denote that rest should be before the breach.
                typNewRestLine.ApplyRestBeforeTime = True

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNewRestLine

    End Function


#End Region

#Region "Driver Rankings"

    ''' <summary>
    ''' Sums, for each industry BFM rule, the hours left before that rule's limit, weighted by
    ''' period. Only the industry BFM list is used, and rules already in breach add nothing.
    ''' </summary>
    Private Function GenerateDriverRank(ByVal dtvWorkHours As DataView, ByVal dteTripStartTime As Date, ByVal dteTripFinishTime As Date, ByVal typConnection As clsConnectionVars) As cls_DriverRanking

        Dim typDriverRanking As New cls_DriverRanking
        Dim lValue As Long
        Dim iIndex As Integer
        Dim typRuleCheck As cls_ValidationResults
        Dim decDaysToCheck As Decimal
        Dim dteDayCheck As Date

        Try
            Dim dteDayLimit As Date

            lValue = 1

            For iIndex = 0 To _lstBFMFatigueRules.Count - 1
                If iIndex > 0 Then

                    If _lstBFMFatigueRules(iIndex - 1).TimePeriod <> _lstBFMFatigueRules(iIndex).TimePeriod Then
                        ' Rules are loaded sorted by TimePeriod within the scheme. Whenever the
                        ' period changes, the weight becomes 10 to the rule's position, so longer
                        ' periods dominate: periods 24, 24, 168 give weights 1, 1, 100. Rules
                        ' sharing a period keep the earlier weight.
                        lValue = 10 ^ iIndex
                    End If
                End If
                ' bErrorOnlyAtEnd holds back the first-rest and consecutive checks until the
                ' window is full.
                typRuleCheck = ValidateRule(_lstBFMFatigueRules(iIndex), dtvWorkHours, dteTripStartTime, dteTripStartTime, typConnection, False, True)

                If _bAbortProcessing Then Exit For

                decDaysToCheck = 0

                If typRuleCheck.ValidResult Then
                    With _lstBFMFatigueRules(iIndex)
                        ' With no work in the window, night-rest rules count from the end of the
                        ' last night rest and other rules from trip start.
                        If typRuleCheck.WorkHours = 0 Then
                            ' Off at least one whole day.
                            If .NightRestFlag = 1 Then
                                dteDayCheck = GetLastNightRestEnd(dteTripStartTime, _lstBFMFatigueRules(iIndex), typConnection)
                            Else
                                dteDayCheck = dteTripStartTime
                            End If
                        Else
                            ' Not off whole day.
                            dteDayCheck = typRuleCheck.EndLastRestBlock
                        End If

                        ' Rules limited by hours before the first rest score the hours still
                        ' allowed: HoursBeforeFirst 5 with 3 worked since rest gives 2.
                        If .HoursBeforeFirst > 0 Then
                            ' Work out remainder.
                            decDaysToCheck = .HoursBeforeFirst - typRuleCheck.WorkFromLastRest
                        Else
                            ' Work out days remainder.
                            If .NightRestFlag = 1 Then
                                ' Night-rest rules reserve 24 hours per required block. A 168-hour
                                ' period needing 2 blocks, counted from trip start, leaves 120
                                ' hours.
                                dteDayLimit = dteDayCheck.AddHours(.TimePeriod - (typRuleCheck.NumRequiredBlocks * 24))
                            Else
                                ' A 168-hour period with 24 hours of total rest, counted from trip
                                ' start, leaves 144 hours.
                                dteDayLimit = dteDayCheck.AddHours(.TimePeriod - .MinTotalRest)
                            End If
                            decDaysToCheck = dteDayLimit.Subtract(dteTripStartTime).TotalHours

                            ' If that limit falls before trip finish and blocks are at least a day
                            ' long, the driver needs a full day off during the trip.
                            If dteDayLimit < dteTripFinishTime And .MinRestBlockLength >= 24 Then
                                typDriverRanking.RequireAllDayRest = True
                            End If
                        End If
                    End With
                End If

                decDaysToCheck = decDaysToCheck * lValue

                typDriverRanking.Ranking += decDaysToCheck
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDriverRanking

    End Function

    ''' <summary>
    ''' If trip start and the time one block earlier are both night rest, trip start is returned.
    ''' Otherwise it returns the finish hour on the same day when trip start is later in the day,
    ''' else on the previous day: with finish 08:00, a 14:30 start gives 08:00 the same day. On an
    ''' exception the default Date is returned.
    ''' </summary>
    Private Function GetLastNightRestEnd(ByVal dteTripStartTime As Date, ByVal typRule As cls_TMS_FatigueRule, ByVal typConnection As clsConnectionVars) As Date

        Try
            Dim dteNightRestFinishHour As Date
            Dim tspHoursBack As TimeSpan

            dteNightRestFinishHour = _typFatigueSetup.FinishNightRestHour

            With typRule

                If IsNightRest(dteTripStartTime, typConnection) And IsNightRest(dteTripStartTime.AddHours(.MinRestBlockLength * -1), typConnection) Then
                    ' If trip plan start time is night rest and also rest of the night rest block then start from this night.
                    GetLastNightRestEnd = dteTripStartTime
                Else
                    tspHoursBack = dteTripStartTime.TimeOfDay
                    If tspHoursBack.CompareTo(dteNightRestFinishHour.TimeOfDay) > 0 Then
                        tspHoursBack = dteTripStartTime.TimeOfDay
                        tspHoursBack = tspHoursBack.Subtract(dteNightRestFinishHour.TimeOfDay)
                        ' If after night rest start then minus the number of hours after midnight.
                        GetLastNightRestEnd = dteTripStartTime.AddHours(tspHoursBack.TotalHours * -1)
                    Else
                        ' Remove 1 day to find start of night rest startime (assuming day before is not a rest).
                        Dim dtePreviousDay As Date = dteTripStartTime.AddDays(-1)
                        GetLastNightRestEnd = New DateTime(dtePreviousDay.Year, dtePreviousDay.Month, dtePreviousDay.Day, dteNightRestFinishHour.Hour, dteNightRestFinishHour.Minute, 0)
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Work Diary Data"

    ''' <summary>
    ''' Returns the 14 days before dteTripStartDate, excluding the start itself, as one row per
    ''' quarter hour in lTimeZoneID time, with gaps filled as rest. Returns Nothing when the diary
    ''' or trip plan lines cannot be read.
    ''' </summary>
    Private Function GetWorkRecords(ByVal lDriverID As Long, ByVal bIsCasual As Boolean, ByVal dteTripStartDate As Date, ByVal lTimeZoneID As Long, _
                                    ByVal lExceptTripID As Long, ByVal typConnection As clsConnectionVars) As DataView

        Try

            'Local vars
            Dim sSQL As String = ""
            Dim dtsWorkHours As DataSet
            ' Fourteen days back: a trip starting at 06:00 on the 15th reads history from 06:00 on
            ' the 1st.
            Dim dteLoop As Date = dteTripStartDate.AddDays(-14)
            Dim dteCurrLoop As Date
            Dim dtvWorkHours As DataView
            Dim iLoop As Integer
            Dim sFilter As String = ""
            Dim dtvTripPlanLines As DataView
            Dim lstMissingDays As New List(Of Date)
            Dim typTimeZone As cls_TimeZone = clsTimeZone.GetTimeZone(lTimeZoneID, False, typConnection)

            'Build query
            sSQL = "SELECT "
            With typTimeZone
                ' The SQL converts stored times into the requested zone, so every comparison below
                ' is in that zone's time.
                sSQL &= "  dbo.ConvertFromUTCDate(LineTime, " & .ID & ", " & .Offset & "," & .DSTUsedFlag & ") AS LineTime "
            End With
            sSQL &= ", WorkingFlag "
            sSQL &= "FROM TMS_WorkDiary "
            sSQL &= " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.WorkDiaryID = TMS_WorkDiary.ID "
            If bIsCasual Then
                sSQL &= " WHERE TMS_WorkDiary.ID = -1 "
            Else
                ' For casual drivers the driver and date conditions are not added, and the trip
                ' plan lookup below is skipped.
                sSQL &= " WHERE TMS_WorkDiary.DriverID = " & lDriverID
                ' The bounds are converted to UTC because LineTime is stored in UTC.
                sSQL &= " AND TMS_WorkDiaryLine.LineTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(dteLoop, lTimeZoneID, typConnection))
                'This plan will be stored in UTC, so the from time needs to be converted
                sSQL &= " AND TMS_WorkDiaryLine.LineTime < " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(dteTripStartDate, lTimeZoneID, typConnection))
            End If

            'Get data
            dtsWorkHours = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsWorkHours)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GoTo EndFunction
                Case Else
                    dtvWorkHours = New DataView(dtsWorkHours.Tables(0))
            End Select

            If dtvWorkHours IsNot Nothing Then

                If Not bIsCasual Then
                    ' Check for missing times and get trip plan data if availiable.
                    dteCurrLoop = dteLoop

                    ' Rather than a missing day count - get entries into a list.
                    For iLoop = 1 To 15
                        If _bAbortProcessing Then Exit For

                        ' Checks 15 calendar days, the 14 back plus the trip start day. A day with
                        ' no diary rows is listed so estimated trip plan lines can fill it.
                        sFilter = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteCurrLoop.Date)
                        sFilter &= " AND LineTime <= " & typConnection.dbcConnector.Date2RowFilter(New Date(dteCurrLoop.Year, dteCurrLoop.Month, dteCurrLoop.Day, 23, 59, 59))

                        dtvWorkHours.RowFilter = sFilter

                        If dtvWorkHours.Count = 0 Then lstMissingDays.Add(dteCurrLoop.Date)
                        dteCurrLoop = dteCurrLoop.AddDays(1)
                    Next

                    If lstMissingDays.Count > 0 Then
                        ' Get missing data.
                        dtvTripPlanLines = GetTripPlanLines(lstMissingDays, lDriverID, dteLoop, dteTripStartDate, typTimeZone, lExceptTripID, typConnection)
                        ' If trip plan lines cannot be read, the whole history is discarded.
                        If dtvTripPlanLines Is Nothing Then Return Nothing

                        ' Merge in.
                        dtvWorkHours.Table.Merge(dtvTripPlanLines.Table)
                    End If
                End If

                'Fill in any periods without entries as rest.
                dtvWorkHours.RowFilter = ""
                ' Blank quarter hours between the 14-day start and trip start become rest. This
                ' gives the unbroken sequence that the position-based rule checks depend on.
                PopulateBlankDays(dtvWorkHours, dteLoop, dteTripStartDate, typConnection, DBConnector.YesNoType.No)
            End If

            Return dtvWorkHours


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GoTo EndFunction
        End Try


EndFunction:

        Return Nothing

    End Function

    ''' <summary>
    ''' Get trip lines from trip plan for driver for given date where the record hasn't already been entered into a work diary.
    ''' </summary>
    ''' <param name="lstDates">List of dates for no diary entries to be found.</param>
    ''' <param name="lDriverID">ID of driver.</param>
    ''' <param name="dteEarliestDate">Earliest date to get.</param>
    ''' <param name="dteLatestDate">Latest date to get.</param>
    ''' <param name="typTimeZone">Timezone of current trip plan.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Dataview containing data.</returns>
    ''' <remarks></remarks>
    Private Function GetTripPlanLines(ByVal lstDates As List(Of Date), ByVal lDriverID As Long, ByVal dteEarliestDate As Date, _
                                      ByVal dteLatestDate As Date, ByVal typTimeZone As cls_TimeZone, ByVal lExceptTripID As Long, _
                                      ByVal typConnection As clsConnectionVars) As DataView

        ' Reads estimated lines of the driver's non-cancelled trip plans that overlap any of the
        ' listed dates. lExceptTripID, the plan currently being checked, is left out.
        Try

            Dim sSQL As String = ""
            Dim dtsTripPlan As DataSet
            Dim dtvTripPlanLines As DataView
            Dim dtvMergedLines As DataView = Nothing
            Dim dtvTripPlanLinesUTC As DataView
            Dim iInd As Integer
            Dim lstMerge As New List(Of Long)

            'Build query
            sSQL = " SELECT " & vbNewLine
            With typTimeZone
                sSQL &= "  dbo.ConvertFromUTCDate(LineTime, " & .ID & ", " & .Offset & "," & .DSTUsedFlag & ") AS LineTime "
            End With
            sSQL &= ", BreakLength " & vbNewLine
            sSQL &= ", TMS_TripPlan.ID AS TripPlanID " & vbNewLine
            sSQL &= " FROM TMS_TripPlan " & vbNewLine
            sSQL &= " INNER JOIN TMS_TripPlanEstLine ON TMS_TripPlanEstLine.TripPlanID = TMS_TripPlan.ID " & vbNewLine
            sSQL &= " WHERE TMS_TripPlan.DriverID = " & lDriverID & vbNewLine
            'Don't include trip plan for this pass in lines
            sSQL &= " AND TMS_TripPlan.StatusID <> " & clsTripPlanStatusVar.GetValue(eTripPlanStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)
            sSQL &= " AND TMS_TripPlan.ID <> " & lExceptTripID
            sSQL &= " AND (" & vbNewLine
            For iInd = 0 To lstDates.Count - 1
                If iInd > 0 Then
                    sSQL &= " OR "
                End If
                With lstDates(iInd)
                    ' Overlap with the whole local day: the plan starts before 23:59:59 and
                    ' finishes at or after 00:00, both converted to UTC.
                    sSQL &= "( EstStartDateTime < " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(New DateTime(.Year, .Month, .Day, 23, 59, 59), typTimeZone.ID, typConnection))
                    sSQL &= " AND EstFinishDateTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(lstDates(iInd), typTimeZone.ID, typConnection))
                End With
                sSQL &= " ) " & vbNewLine
            Next
            sSQL &= " ) "
            sSQL &= " ORDER BY TMS_TripPlanEstLine.LineTime "

            'Get data
            dtsTripPlan = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTripPlan)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GoTo EndFunction
                Case DBConnector.TrueFalseErrorType.True
                    ' With no matching plans an empty view is returned, not Nothing, so the caller
                    ' merges nothing and carries on.
                    Return InitialiseWorkDiaryView(typConnection)
                Case Else
                    If _bAbortProcessing Then GoTo EndFunction

                    dtvTripPlanLines = New DataView(dtsTripPlan.Tables(0))

                    'Get trip plan lines for trip plans
                    'Need a different table for each trip plan, as can get clash with times
                    For iInd = 0 To dtvTripPlanLines.Count - 1
                        If Not lstMerge.Contains(dtvTripPlanLines(iInd)("TripPlanID")) Then
                            lstMerge.Add(dtvTripPlanLines(iInd)("TripPlanID"))
                        End If
                    Next

                    For iInd = 0 To lstMerge.Count - 1

                        If _bAbortProcessing Then GoTo EndFunction

                        dtvTripPlanLines.RowFilter = "TripPlanID = " & lstMerge(iInd)

                        ' Each plan is expanded into quarter-hour rows separately. No zone IDs are
                        ' passed, so times are copied unchanged.
                        dtvTripPlanLinesUTC = ConvertTimes(dtvTripPlanLines, typConnection)

                        If dtvTripPlanLinesUTC Is Nothing Then GoTo EndFunction

                        If dtvMergedLines Is Nothing Then
                            dtvMergedLines = dtvTripPlanLinesUTC
                        Else
                            dtvMergedLines.Table.Merge(dtvTripPlanLinesUTC.Table)
                        End If
                    Next

                    dtvMergedLines.Table.Columns.Add(New DataColumn("Deleted", GetType(Boolean)))
                    dtvMergedLines.Sort = "LineTime"
                    For iInd = 0 To dtvMergedLines.Count - 1

                        ' Rows on dates that have diary entries, or outside dteEarliestDate up to
                        ' but not including dteLatestDate, are removed, so only days without diary
                        ' rows take plan data.
                        If Not lstDates.Contains(DirectCast(dtvMergedLines(iInd)("LineTime"), Date).Date) Then
                            dtvMergedLines(iInd)("Deleted") = True
                        End If
                        ' Trim start and end.
                        If dtvMergedLines(iInd)("LineTime") >= dteLatestDate Or dtvMergedLines(iInd)("LineTime") < dteEarliestDate Then
                            dtvMergedLines(iInd)("Deleted") = True
                        End If
                    Next

                    ' Deleting from the filtered view drops each row from it, so index 0 is always
                    ' the next row to delete.
                    dtvMergedLines.RowFilter = "Deleted = " & True
                    While dtvMergedLines.Count > 0
                        dtvMergedLines.Delete(0)
                    End While

                    ' Set filter back and remove deleted column.
                    dtvMergedLines.RowFilter = ""
                    dtvMergedLines.Table.Columns.Remove("Deleted")
                    Return dtvMergedLines

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

EndFunction:

        Return Nothing

    End Function

    ''' <summary>
    ''' Populate a dataview with a blank set of 15 minute entries.  A start and finish date are given to save adding to the last day of the trip.  When adding blank entries
    ''' for empty work records the require working days then have a time in (say 8:00) to create a working day longer than 24 hours. 
    ''' </summary>
    ''' <param name="dtvWorkHours">Dataview to populate.</param>
    ''' <param name="dteStartDate">Time at start of required period.</param>
    ''' <param name="dteFinishDate">Time at end of required period.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub PopulateBlankDays(ByVal dtvWorkHours As DataView, ByVal dteStartDate As Date, ByVal dteFinishDate As Date, _
                                  ByVal typConnection As clsConnectionVars, Optional ByVal ynDefaultWorkingFlag As DBConnector.YesNoType = DBConnector.YesNoType.No)

        ' Assumes rows from dteStartDate lie on quarter-hour steps from it. Position iIndex is
        ' compared with the expected time, and a mismatch inserts that row, which the sort then
        ' moves into that position. With rows at 06:00 and 06:30, starting at 06:00 for three
        ' periods, 06:15 is added at position 1 and 06:30 then matches at position 2.
        Try

            Dim iIndex As Integer, dteIterationTime As Date = dteStartDate
            Dim drwNewRow As DataRow, tspDifference As TimeSpan, iNumMinutes As Integer

            tspDifference = dteFinishDate.Subtract(dteStartDate)
            ' Rounded up so a part quarter hour still gets a row: 06:00 to 06:20 gives 2 rows.
            iNumMinutes = Math.Ceiling(tspDifference.TotalMinutes / 15)

            'Set filter so we get all filtered days
            dtvWorkHours.RowFilter = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteStartDate)
            ' This filter and sort stay on the view afterwards, so callers reset the filter
            ' themselves.
            dtvWorkHours.Sort = "LineTime"

            For iIndex = 0 To iNumMinutes - 1
                If _bAbortProcessing Then Exit For
                'Check the current index is not already populated
                If dtvWorkHours.Count <= iIndex OrElse dtvWorkHours(iIndex)("LineTime") <> dteIterationTime Then
                    'Add blank entry if empty
                    drwNewRow = dtvWorkHours.Table.NewRow
                    drwNewRow("LineTime") = dteIterationTime
                    drwNewRow("WorkingFlag") = ynDefaultWorkingFlag
                    dtvWorkHours.Table.Rows.Add(drwNewRow)
                    dtvWorkHours.Table.AcceptChanges()
                End If
                'Move to next period
                dteIterationTime = dteIterationTime.AddMinutes(15)
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Convert a times from trip plan or work diary to UTC.
    ''' </summary>
    ''' <param name="dtvTripPlanLines">Rows to convert.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <param name="lFromTimeZoneID">ID of Timezone to convert from.</param>
    ''' <param name="lToTimeZoneID">ID of Timezone to convert to.</param>
    ''' <returns>Dataview containing UTC times.</returns>
    ''' <remarks></remarks>
    Public Function ConvertTimes(ByVal dtvTripPlanLines As DataView, ByVal typConnection As clsConnectionVars, _
                                 Optional ByVal lFromTimeZoneID As Long = -1, Optional ByVal lToTimeZoneID As Long = -1) As DataView

        ' Expands trip plan lines into quarter-hour rows. The first line only sets the start time,
        ' and its BreakLength is not used. Each later line fills work up to its own time, then its
        ' BreakLength as rest. Lines at 06:00, 10:00 (0.5-hour break) and 14:00 give work
        ' 06:00-09:45, rest 10:00-10:15 and work 10:30-13:45. With equal zone IDs, including the
        ' defaults, times are copied unchanged.
        Dim dtvWorkDiary As DataView
        Dim iInd As Integer
        Dim dteCurrTime As Date

        Try

            Dim dteFrom As Date

            dtvWorkDiary = InitialiseWorkDiaryView(typConnection)

            For iInd = 0 To dtvTripPlanLines.Count - 1

                If _bAbortProcessing Then Exit For

                'Is this the first entry
                If dteCurrTime.Year = 1 Then
                    'If time zones are the same, no conversion is required 
                    If lFromTimeZoneID <> lToTimeZoneID Then
                        dteCurrTime = clsTimeZone.ConvertDate(CDate(dtvTripPlanLines(iInd)("LineTime")), lFromTimeZoneID, lToTimeZoneID, typConnection)
                    Else
                        dteCurrTime = dtvTripPlanLines(iInd)("LineTime")
                    End If
                Else
                    'If time zones are the same, no conversion is required 
                    If lFromTimeZoneID <> lToTimeZoneID Then
                        dteFrom = clsTimeZone.ConvertDate(CDate(dtvTripPlanLines(iInd)("LineTime")), lFromTimeZoneID, lToTimeZoneID, typConnection)
                    Else
                        dteFrom = dtvTripPlanLines(iInd)("LineTime")
                    End If


                    FillTimes(dtvWorkDiary, dteCurrTime, dteFrom, DBConnector.YesNoType.Yes, typConnection)
                    'Set current time
                    dteCurrTime = dteFrom

                    'Add a break if we have one at trip plan level or daily level
                    If dtvTripPlanLines(iInd)("BreakLength") > 0 Then
                        'Add trip plan level break
                        dteFrom = dteCurrTime.AddHours(dtvTripPlanLines(iInd)("BreakLength"))
                        FillTimes(dtvWorkDiary, dteCurrTime, dteFrom, DBConnector.YesNoType.No, typConnection)
                        'Set current time
                        dteCurrTime = dteFrom
                    End If

                End If

            Next

            dtvWorkDiary.Sort = "LineTime"
            Return dtvWorkDiary

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Every time is counted every 15 minutes from start of tripplan/workdiary, so that we can get the exact date at which a break in the journey
    ''' becomes unacceptable
    ''' </summary>
    ''' <param name="dtvWorkDiary">Dataview to process.  Must already exist.</param>
    ''' <param name="dteStartTime">Start time.</param>
    ''' <param name="dteFinishWork">Time to finish adding entries.</param>
    ''' <param name="iWorking">Whether working or resting.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub FillTimes(ByVal dtvWorkDiary As DataView, ByVal dteStartTime As DateTime, ByVal dteFinishWork As DateTime, _
                          ByVal iWorking As DBConnector.YesNoType, ByVal typConnection As clsConnectionVars)

        ' Writes one row per quarter hour, including dteStartTime and excluding dteFinishWork:
        ' 06:00 to 10:00 gives 16 rows, the last at 09:45.
        Try

            Dim iInd As Integer
            Dim drwNewRow As DataRow
            Dim tspDifference As TimeSpan = dteFinishWork.Subtract(dteStartTime)

            For iInd = 1 To CInt(tspDifference.TotalMinutes) / 15

                If _bAbortProcessing Then Exit For

                drwNewRow = dtvWorkDiary.Table.NewRow
                drwNewRow("LineTime") = dteStartTime
                drwNewRow("WorkingFlag") = iWorking
                dtvWorkDiary.Table.Rows.Add(drwNewRow)
                dtvWorkDiary.Table.AcceptChanges()
                dteStartTime = dteStartTime.AddMinutes(15)
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Create a dataview with two columns to store work times
    ''' </summary>
    ''' <returns>Empty dataview.</returns>
    ''' <remarks></remarks>
    Private Function InitialiseWorkDiaryView(ByVal typConnection As clsConnectionVars) As DataView

        Dim dtvList As DataView

        Try
            ' The same two columns read from the diary, so these tables can be merged with it.
            Dim dtbLists As DataTable = New DataTable("Table")

            With dtbLists
                'If the data is already UTC, then the ConvertToFromUTC function will do nothing
                'We convert here all dates into UTC for the table to make the merge function work.
                .Columns.Add(New DataColumn("LineTime", GetType(DateTime)))
                .Columns.Add(New DataColumn("WorkingFlag", GetType(System.Int32)))
            End With

            dtvList = New DataView(dtbLists)

            Return dtvList


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Create work diary lines from trip plan rest and/or work hour entries.
    ''' </summary>
    ''' <param name="dtvWorkDiary">Dataview to populate.</param>
    ''' <param name="dteTripStart">Start time of trip.</param>
    ''' <param name="sFromDepot">Start depot.</param>
    ''' <param name="sDestDepot">End depot.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Trip plan data view from work records.</returns>
    ''' <remarks></remarks>
    Private Function PopulateTripPlanFromWorkDiary(ByVal dtvWorkDiary As DataView, ByVal dteTripStart As Date, ByVal sFromDepot As String, _
                                                   ByVal sDestDepot As String, ByVal typConnection As clsConnectionVars) As DataView

        Dim dtvTripPlan As DataView = New DataView
        Dim lLoop As Integer
        Dim ynLastLine As DBConnector.YesNoType
        Dim dteRestBlockStart As Date
        Dim decRestBlockLength As Decimal

        Try

            Dim dteEndJourney As Date

            ' -1 matches no flag, so the first rest row after the start always opens a block.
            ynLastLine = -1

            'Create new, empty trip plan data view
            dtvTripPlan = clsTripPlanEstLine.InitialiseDataView(typConnection)

            dtvWorkDiary.RowFilter = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteTripStart)
            dtvWorkDiary.Sort = "LineTime"

            ' The destination time is the end of the last quarter hour.
            dteEndJourney = DirectCast(dtvWorkDiary(dtvWorkDiary.Count - 1)("LineTime"), Date).AddMinutes(15)

            For lLoop = 0 To dtvWorkDiary.Count - 1

                ' The first row becomes the journey start whatever its flag, and it is never
                ' counted as rest.
                If lLoop = 0 Then
                    'Add a row for the start of the journey
                    PopulateTripPlanLine(dteTripStart, dtvTripPlan, eTripPlanBreakType.JourneyStart, 0, sFromDepot, typConnection)
                Else
                    'Validation of trip plan works in days - if the last record wa sa work time (false) and this change is to work (true) then
                    'add the entry to the trip plan.
                    If dtvWorkDiary(lLoop)("WorkingFlag") = DBConnector.YesNoType.Yes Then
                        ' A work row closes the current rest run and emits it as one line at the
                        ' run's first row.
                        If decRestBlockLength > 0 Then
                            PopulateTripPlanLine(dteRestBlockStart, dtvTripPlan, GetRestType(dteRestBlockStart, decRestBlockLength, typConnection), decRestBlockLength, "", typConnection)
                        End If
                        decRestBlockLength = 0
                    Else
                        decRestBlockLength += 0.25
                        If ynLastLine <> dtvWorkDiary(lLoop)("WorkingFlag") Then dteRestBlockStart = dtvWorkDiary(lLoop)("LineTime")
                    End If
                    ynLastLine = dtvWorkDiary(lLoop)("WorkingFlag")

                End If
            Next

            ' A rest run that reaches the last row is emitted too.
            If decRestBlockLength > 0 Then
                PopulateTripPlanLine(dteRestBlockStart, dtvTripPlan, GetRestType(dteRestBlockStart, decRestBlockLength, typConnection), decRestBlockLength, "", typConnection)
            End If

            'Add a row for the end of the journey
            PopulateTripPlanLine(dteEndJourney, dtvTripPlan, eTripPlanBreakType.Destination, 0, sDestDepot, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvTripPlan

    End Function

    ''' <summary>
    ''' Add new line to a trip plan data view.
    ''' </summary>
    ''' <param name="dteTime">Time of entry.</param>
    ''' <param name="dtvTripPlan">Dataview.</param>
    ''' <param name="eBreakType">Type of break.</param>
    ''' <param name="decBreakLength">Length of break (if any).</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <remarks></remarks>
    Private Sub PopulateTripPlanLine(ByVal dteTime As Date, ByVal dtvTripPlan As DataView, ByVal eBreakType As eTripPlanBreakType, ByVal decBreakLength As Decimal, _
                                     ByVal sLocation As String, ByVal typConnection As clsConnectionVars)

        Try

            Dim drwNewRow As DataRow = dtvTripPlan.Table.NewRow
            drwNewRow("LineTime") = dteTime
            drwNewRow("Location") = sLocation
            drwNewRow("BreakTypeID") = Val(clsTripPlanBreakTypeVar.GetValue(eBreakType, typConnection, ReturnTypes.ID))
            drwNewRow("BreakLength") = decBreakLength
            drwNewRow("CompliesFlag") = DBConnector.YesNoType.Yes
            drwNewRow("CompCompliesFlag") = DBConnector.YesNoType.Yes
            drwNewRow("BreakTypeDesc") = clsTripPlanBreakTypeVar.GetValue(eBreakType, typConnection, ReturnTypes.Description)
            drwNewRow("EndRestTime") = dteTime.AddHours(decBreakLength)
            drwNewRow("DispLineDate") = dteTime
            drwNewRow("DispLineTime") = dteTime
            drwNewRow("ComplyDesc") = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.Description)
            drwNewRow("ReasonDesc") = ""
            dtvTripPlan.Table.Rows.Add(drwNewRow)
            dtvTripPlan.Table.AcceptChanges()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Get type of rest.
    ''' </summary>
    ''' <param name="dteStarttime">When rest starts.</param>
    ''' <param name="decBreakLength">Length of rest.</param>
    ''' <param name="typConnection">Database connection.</param>
    ''' <returns>Type of rest.</returns>
    ''' <remarks></remarks>
    Private Function GetRestType(ByVal dteStarttime As Date, ByVal decBreakLength As Decimal, ByVal typConnection As clsConnectionVars) As eTripPlanBreakType

        ' Under 7 hours is Rest, and 24 hours or more is RestDay. In between, it is NightRest when
        ' the start and 7 hours after it both fall in the night window, when the finish and 7
        ' hours before it both do, or when only the point 7 hours before the finish does;
        ' otherwise it is StationaryRest. With a 22:00 to 08:00 window, 8 hours from 23:00 is
        ' NightRest.
        Dim eReturnVal As eTripPlanBreakType = eTripPlanBreakType.Rest
        Dim dteFinishTime As Date
        Dim bIsNightRest As Boolean

        Try
            If decBreakLength < 7 Then
                eReturnVal = eTripPlanBreakType.Rest
            ElseIf decBreakLength >= 24 Then
                eReturnVal = eTripPlanBreakType.RestDay
            Else
                dteFinishTime = dteStarttime.AddHours(decBreakLength)
                If IsNightRest(dteStarttime, typConnection) And IsNightRest(dteStarttime.AddHours(7), typConnection) Then
                    bIsNightRest = True
                ElseIf IsNightRest(dteFinishTime, typConnection) And IsNightRest(dteFinishTime.AddHours(-7), typConnection) Then
                    bIsNightRest = True
                End If
                If Not bIsNightRest AndAlso Not IsNightRest(dteStarttime, typConnection) And Not IsNightRest(dteFinishTime, typConnection) And IsNightRest(dteFinishTime.AddHours(-7), typConnection) Then
                    bIsNightRest = True
                End If
                If bIsNightRest Then
                    eReturnVal = eTripPlanBreakType.NightRest
                Else
                    eReturnVal = eTripPlanBreakType.StationaryRest
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eReturnVal

    End Function

#End Region


#Region "Public Classes"

    Public Class FatigueProcessorResults : Inherits EventArgs
        'Results of generating a trip plan - the processor runs the fatigue rules against the driver's work history
        'and trip prospects to ensure that there isn't a rule breach.
        'If there is a short coming in rest it will attempt to fill in the blanks to avoid a rule breach.


        Private _dtvResultsView As DataView
        Private _bValidResult As Boolean
        Private _bHasAborted As Boolean
        Private _bLongBreachAtStart As Boolean


        Public ReadOnly Property ResultsView As DataView
            Get
                Return _dtvResultsView
            End Get
        End Property

        Public ReadOnly Property ValidResult As Boolean
            Get
                Return _bValidResult
            End Get
        End Property

        Public ReadOnly Property HasAborted As Boolean
            Get
                Return _bHasAborted
            End Get
        End Property

        Public ReadOnly Property LongBreachAtStart() As Boolean
            Get
                Return _bLongBreachAtStart
            End Get
        End Property

        Public Sub New(ByVal dtvView As DataView, ByVal bHasAborted As Boolean, ByVal bValidResult As Boolean, _
                       ByVal bLongBreachAtStart As Boolean)

            MyBase.New()

            _dtvResultsView = dtvView
            _bValidResult = bValidResult
            _bHasAborted = bHasAborted
            _bLongBreachAtStart = bLongBreachAtStart

        End Sub

    End Class


#End Region

End Class
