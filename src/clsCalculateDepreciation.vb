Option Explicit On

Imports System.Math
Imports DBConnector.CentralHandler
Imports ManageParameters.ManageParameters

''' <summary>
''' Book and tax depreciation for one GL period; calculation settings sit in Shared fields, so
''' all instances share them.
''' </summary>
Public Class clsCalculateDepreciation
    ''' <summary>
    ''' Carries the number of asset rows handled so far.
    ''' </summary>
    Public Event RecordProcessed(ByVal lTotalProcessed As Long)
    Private Shared _typAMSDefaults As clsDefaultValueVar
    Private Shared _bProcessByMonth As Boolean
    Private Shared _bAltStraightLineMethod As Boolean
    Private Shared _dWriteOffAmount As Double
    '===============
    Public Function CalculateBulkAsset(ByVal dtvAsset As DataView, ByVal typPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As Integer
        ' Computes and saves one depreciation record per asset row for typPeriod and returns
        ' how many records were inserted, not how many rows were read.
        Dim lRecord As Integer = 0
        Try
            ' These objects are reused for every row, so a field assigned only when its column
            ' is not DBNull keeps an earlier row's value when the column is null.
            Dim typAsset As New cls_AMS_Asset
            Dim typDepreciation As New cls_AMS_Depreciation
            Dim typDeprValues As New cls_DepreciationValues
            Dim typGLYear As cls_FMS_GL_Year
            Dim typInitPeriod As New cls_FMS_GL_Calendar
            Dim lInitialYearID As Long
            Dim dteGLYearStartDate As DateTime
            Dim ndxAsset As Integer
            Dim drwAsset As DataRow

            Const lPROCESS_EVERY As Long = 10

            typGLYear = clsGL_Year.GetFMS_GL_Year(typPeriod.YearID, typConnection)
            dteGLYearStartDate = typGLYear.StartDate.AddDays(-1)

            For ndxAsset = 0 To dtvAsset.Count - 1
                drwAsset = dtvAsset.Table.Rows(ndxAsset)

                'Set the Asset Values
                typAsset.ID = CType(drwAsset.Item("ID"), Long)
                typAsset.AssetNo = drwAsset.Item("AssetNo").ToString
                typAsset.ProductID = CType(drwAsset.Item("ProductID"), Long)
                typAsset.LocationID = CType(drwAsset.Item("LocationID"), Long)
                typAsset.DepartmentID = CType(drwAsset.Item("DepartmentID"), Long)
                typAsset.GLLocationID = CType(drwAsset.Item("GLLocationID"), Long)

                If Not IsDBNull(drwAsset.Item("PurchaseDate")) Then
                    typAsset.PurchaseDate = CType(drwAsset.Item("PurchaseDate"), Date)
                End If
                typAsset.PurchaseCost = CType(drwAsset.Item("PurchaseCost"), Double)
                typAsset.ResidualValue = CType(drwAsset.Item("ResidualValue"), Double)

                typAsset.BookDeprMethodID = CType(drwAsset.Item("BookDeprMethodID"), Long)
                typAsset.BookDeprRate = CType(drwAsset.Item("BookDeprRate"), Double)
                If Not IsDBNull(drwAsset.Item("BookDeprStartDate")) Then
                    typAsset.BookDeprStartDate = CType(drwAsset.Item("BookDeprStartDate"), Date)
                End If
                If Not IsDBNull(drwAsset.Item("BookDeprEndDate")) Then
                    typAsset.BookDeprEndDate = CType(drwAsset.Item("BookDeprEndDate"), Date)
                End If
                typAsset.BookDeprInitial = CType(drwAsset.Item("BookDeprInitial"), Double)
                typAsset.BookDeprYTDInitial = CType(drwAsset.Item("BookDeprYTDInitial"), Double)

                typAsset.TaxDeprMethodID = CType(drwAsset.Item("TaxDeprMethodID"), Long)
                typAsset.TaxDeprRate = CType(drwAsset.Item("TaxDeprRate"), Double)
                If Not IsDBNull(drwAsset.Item("TaxDeprStartDate")) Then
                    typAsset.TaxDeprStartDate = CType(drwAsset.Item("TaxDeprStartDate"), Date)
                End If
                If Not IsDBNull(drwAsset.Item("TaxDeprEndDate")) Then
                    typAsset.TaxDeprEndDate = CType(drwAsset.Item("TaxDeprEndDate"), Date)
                End If
                typAsset.TaxDeprInitial = CType(drwAsset.Item("TaxDeprInitial"), Double)
                typAsset.TaxDeprYTDInitial = CType(drwAsset.Item("TaxDeprYTDInitial"), Double)

                'Setup the last depreciation computation
                typAsset._HasDepreciation = CType(drwAsset.Item("HasDepreciation"), Boolean)
                typAsset._InitialDepr.ID = CType(drwAsset.Item("InitialDeprID"), Long)
                If Not IsDBNull(drwAsset.Item("InitialDeprDate")) Then
                    typAsset._InitialDepr.DeprDate = CType(drwAsset.Item("InitialDeprDate"), Date)
                End If

                'Get the Initial Year ID
                lInitialYearID = 0
                ' The day after the initial depreciation date decides its GL year. Example: an
                ' initial charge dated the last day of a year falls in the next year, so its
                ' YTD initial amounts count toward that year.
                If typAsset._InitialDepr.ID > 0 AndAlso clsGL_CalendarFunction.GetGLPeriodID(typAsset._InitialDepr.DeprDate.AddDays(1), typInitPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus) Then
                    lInitialYearID = typInitPeriod.YearID
                End If

                'Get the values from the view
                typDeprValues.LastDeprDate = CType(drwAsset.Item("LastDeprDate"), Date)
                typDeprValues.Period = typPeriod
                typDeprValues.GLYearStartDate = typGLYear.StartDate
                typDeprValues.GLYearEndDate = typGLYear.EndDate
                typDeprValues.BookDeprMethod = CType(drwAsset.Item("BookMethod"), Integer)
                typDeprValues.BookDeprManual = CType(drwAsset.Item("BookManual"), Boolean)
                typDeprValues.BookDeprAccum = CType(drwAsset.Item("BookDeprTotal"), Double)
                typDeprValues.BookDeprYTD = CType(drwAsset.Item("BookDeprYTDTotal"), Double)
                typDeprValues.TaxDeprMethod = CType(drwAsset.Item("TaxMethod"), Integer)
                typDeprValues.TaxDeprManual = CType(drwAsset.Item("TaxManual"), Boolean)
                typDeprValues.TaxDeprAccum = CType(drwAsset.Item("TaxDeprTotal"), Double)
                typDeprValues.TaxDeprYTD = CType(drwAsset.Item("TaxDeprYTDTotal"), Double)

                'Add the initial depr if current year is the same as the initial depr
                If typPeriod.YearID = lInitialYearID Then
                    ' Initial YTD amounts are added only in the GL year found above.
                    typDeprValues.BookDeprYTD += typAsset.BookDeprYTDInitial
                    typDeprValues.TaxDeprYTD += typAsset.TaxDeprYTDInitial
                End If

                drwAsset = Nothing

                ' Only assets depreciated through at least the day before this GL year starts
                ' are processed. Example: a year starting Jan 1 needs LastDeprDate on or after
                ' Dec 31; Nov 30 skips the asset with a warning and it is not counted.
                If typDeprValues.LastDeprDate < dteGLYearStartDate Then
                    typConnection.chlHandler.MLMsg_Handler("frmBulkDepreciation_6", MsgBoxStyle.Exclamation, New String() {typAsset.AssetNo})
                Else
                    If CalculateSingleAsset(typAsset, typDeprValues, typConnection) Then
                        typDepreciation.AssetID = typAsset.ID
                        typDepreciation.TranDate = Now
                        typDepreciation.DeprDate = typPeriod.PeriodEndDate
                        typDepreciation.GLYearID = typPeriod.YearID
                        typDepreciation.GLPeriodID = typPeriod.ID
                        typDepreciation.BookDepr = typDeprValues.BookDeprCalc
                        typDepreciation.TaxDepr = typDeprValues.TaxDeprCalc
                        typDepreciation.IsDistributed = DBConnector.YesNoType.No
                        typDepreciation.UserID = typConnection.chlHandler.UserID
                        ' The asset's LastUpdated carries the same timestamp as the record's
                        ' TranDate.
                        typAsset.LastUpdated = typDepreciation.TranDate
                        typAsset.LastUserID = typConnection.chlHandler.UserID

                        ' Only successful inserts count toward the return value.
                        If clsAssetDepreciation.InsertAMS_Depreciation(typAsset, typDepreciation, typConnection) Then lRecord += 1
                    End If
                End If

                ' Lets the form repaint and handle progress events during a long run.
                Application.DoEvents()
                ' Progress is raised at rows 0, 10, 20 and so on, reporting 1, 11, 21.
                If ndxAsset Mod lPROCESS_EVERY = 0 Then RaiseEvent RecordProcessed(ndxAsset + 1)
            Next ndxAsset
            ' After the loop ndxAsset equals dtvAsset.Count, so this reports the final total.
            RaiseEvent RecordProcessed(ndxAsset)

        Catch Ex As Exception
            ' The Try wraps the whole loop, so an exception stops the remaining rows and the
            ' count reached so far is returned.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return lRecord
    End Function
    '===============
    Public Shared Function CalculateSingleAsset(ByVal typAsset As cls_AMS_Asset, ByRef typDepreciationValues As cls_DepreciationValues, ByVal typConnection As clsConnectionVars) As Boolean
        ' Fills BookDeprCalc and TaxDeprCalc of typDepreciationValues from the asset's book
        ' and tax settings. Method codes 2 and 3 are computed the same way; 5 and any unlisted
        ' code assign nothing, so the Calc field keeps the value it had before.
        Try
            ' One object serves both book and tax; the tax block has to set every field again
            ' or book values would carry over.
            Dim typDeprCalcValue As New cls_DeprCalcValues
            Dim typGLPeriod As New cls_FMS_GL_Calendar

            ' Settings are read on the first call only and kept in Shared fields for every
            ' later call and instance, so changed settings apply only in a new process.
            If _typAMSDefaults Is Nothing Then
                _typAMSDefaults = New clsDefaultValueVar(typConnection, "ASSET_DEPR")
                ' A flag is on only when the stored value equals the Yes value; Val turns text
                ' without a leading number into 0.
                _bAltStraightLineMethod = Val(_typAMSDefaults.GetValue("ALT_DEPR_METHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID)
                _bProcessByMonth = Val(_typAMSDefaults.GetValue("DEPR_BY_MONTH", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID)
                ' A missing or non-numeric setting gives 0, which makes the write-off cap a
                ' plain cap at the remaining base.
                _dWriteOffAmount = Val(_typAMSDefaults.GetValue("DEPR_WRITEOFF", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            End If

            'Book Depr
            'Setup DeprCalcValues
            With typDeprCalcValue
                .DeprStartDate = typAsset.BookDeprStartDate
                .DeprEndDate = typAsset.BookDeprEndDate
                ' Without an earlier charge the calculation starts from the depreciation start
                ' date, which the method functions detect by LastDeprDate equalling
                ' DeprStartDate.
                If typAsset._HasDepreciation Or typAsset._InitialDepr.ID > 0 Then
                    .LastDeprDate = typDepreciationValues.LastDeprDate.Date
                Else
                    .LastDeprDate = typAsset.BookDeprStartDate.Date
                End If
                .Period = typDepreciationValues.Period
                .GLYearStartDate = typDepreciationValues.GLYearStartDate
                .GLYearEndDate = typDepreciationValues.GLYearEndDate
                'Get the Book Start GL Year ID
                If clsGL_CalendarFunction.GetGLPeriodID(typAsset.BookDeprStartDate, typGLPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus) Then
                    ' typGLPeriod is reused for each lookup; a date with no GL period gives a
                    ' year ID of 0.
                    .StartGLYearID = typGLPeriod.YearID
                Else
                    .StartGLYearID = 0
                End If
                'Get the Book End GL Year ID
                If clsGL_CalendarFunction.GetGLPeriodID(typAsset.BookDeprEndDate, typGLPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus) Then
                    .EndGLYearID = typGLPeriod.YearID
                Else
                    .EndGLYearID = 0
                End If
                .PurchaseValue = typAsset.PurchaseCost
                .ResidualValue = typAsset.ResidualValue
                ' Initial depreciation is added to the recorded total to form accumulated
                ' depreciation, while YTD arrives already adjusted by the caller.
                .AccumDepr = typDepreciationValues.BookDeprAccum + typAsset.BookDeprInitial
                .InitialDepr = typAsset.BookDeprInitial
                .YTDDepr = typDepreciationValues.BookDeprYTD
                .DeprRate = typAsset.BookDeprRate
            End With

            'Do the Calculation based on the Depreciation Method
            Select Case typDepreciationValues.BookDeprMethod
                Case 1
                    '*******************************************
                    'Straight Line Method (There are 3 variants)
                    'PurchaseValue - ResidualValue - TotalDepr / DaysForDepr * DaysInPeriod where DaysForDepr = DeprStartDate to DeprEndDate
                    'PurchaseValue - ResidualValue - TotalDepr / DaysForDepr * DaysInPeriod where DaysForDepr = DeprStartDate to GLYear End Date
                    'PurchaseValue - ResidualValue - TotalDepr / MonthsForDepr where MonthsForDepr is the monthly difference between LastDeprDate and EndDate
                    If _bAltStraightLineMethod Then
                        typDepreciationValues.BookDeprCalc = StraightLineMethod_Alt(typDeprCalcValue, typConnection)
                    Else
                        If _bProcessByMonth Then
                            typDepreciationValues.BookDeprCalc = StraightLineMethod_Month(typDeprCalcValue, typConnection)
                        Else
                            typDepreciationValues.BookDeprCalc = StraightLineMethod_Day(typDeprCalcValue, typConnection)
                        End If
                    End If
                Case 2, 3
                    '*******************************************
                    'Declining Balance Method (There are 2 variants)
                    If _bProcessByMonth Then
                        typDepreciationValues.BookDeprCalc = DecliningBalanceMethod_Month(typDeprCalcValue, typConnection)
                    Else
                        typDepreciationValues.BookDeprCalc = DecliningBalanceMethod_Day(typDeprCalcValue, typConnection)
                    End If

                Case 4
                    '*******************************************
                    'Sum of the Year's Digits Method
                    'Sum of the occurence of Months * (PurchaseValue - ResidualValue - InitialDepr + YTDDepr) / Total Months of Charge / Remaining Months to Charge
                    typDepreciationValues.BookDeprCalc = SumOfYearsMethod_Month(typDeprCalcValue, typConnection)
                Case 5
                    '*******************************************
                    'None
            End Select

            'Tax Depr
            'Setup DeprCalcValues
            With typDeprCalcValue
                .DeprStartDate = typAsset.TaxDeprStartDate
                .DeprEndDate = typAsset.TaxDeprEndDate
                If typAsset._HasDepreciation Or typAsset._InitialDepr.ID > 0 Then
                    .LastDeprDate = typDepreciationValues.LastDeprDate.Date
                Else
                    .LastDeprDate = typAsset.TaxDeprStartDate.Date
                End If
                .Period = typDepreciationValues.Period
                .GLYearStartDate = typDepreciationValues.GLYearStartDate
                .GLYearEndDate = typDepreciationValues.GLYearEndDate
                'Get the Tax Start GL Year ID
                If clsGL_CalendarFunction.GetGLPeriodID(typAsset.TaxDeprStartDate, typGLPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus) Then
                    .StartGLYearID = typGLPeriod.YearID
                Else
                    .StartGLYearID = 0
                End If
                'Get the Tax End GL Year ID
                If clsGL_CalendarFunction.GetGLPeriodID(typAsset.TaxDeprEndDate, typGLPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus) Then
                    .EndGLYearID = typGLPeriod.YearID
                Else
                    .EndGLYearID = 0
                End If
                .PurchaseValue = typAsset.PurchaseCost
                .ResidualValue = typAsset.ResidualValue
                .AccumDepr = typDepreciationValues.TaxDeprAccum + typAsset.TaxDeprInitial
                .InitialDepr = typAsset.TaxDeprInitial
                .YTDDepr = typDepreciationValues.TaxDeprYTD
                .DeprRate = typAsset.TaxDeprRate
            End With

            'Do the Calculation based on the Depreciation Method
            Select Case typDepreciationValues.TaxDeprMethod
                Case 1
                    '*******************************************
                    'Straight Line Method (There are 3 variants)
                    'PurchaseValue - ResidualValue - TotalDepr / DaysForDepr * DaysInPeriod where DaysForDepr = DeprStartDate to DeprEndDate
                    'PurchaseValue - ResidualValue - TotalDepr / DaysForDepr * DaysInPeriod where DaysForDepr = DeprStartDate to GLYear End Date
                    'PurchaseValue - ResidualValue - TotalDepr / MonthsForDepr where MonthsForDepr is the monthly difference between LastDeprDate and EndDate
                    If _bAltStraightLineMethod Then
                        typDepreciationValues.TaxDeprCalc = StraightLineMethod_Alt(typDeprCalcValue, typConnection)
                    Else
                        If _bProcessByMonth Then
                            typDepreciationValues.TaxDeprCalc = StraightLineMethod_Month(typDeprCalcValue, typConnection)
                        Else
                            typDepreciationValues.TaxDeprCalc = StraightLineMethod_Day(typDeprCalcValue, typConnection)
                        End If
                    End If
                Case 2, 3
                    '*******************************************
                    'Declining Balance Method (There are 2 variants)
                    If _bProcessByMonth Then
                        typDepreciationValues.TaxDeprCalc = DecliningBalanceMethod_Month(typDeprCalcValue, typConnection)
                    Else
                        typDepreciationValues.TaxDeprCalc = DecliningBalanceMethod_Day(typDeprCalcValue, typConnection)
                    End If
                Case 4
                    '*******************************************
                    'Sum of the Year's Digits Method
                    'Sum of the occurence of Months * (PurchaseValue - ResidualValue - InitialDepr + YTDDepr) / Total Months of Charge / Remaining Months to Charge
                    typDepreciationValues.TaxDeprCalc = SumOfYearsMethod_Month(typDeprCalcValue, typConnection)
                Case 5
                    '*******************************************
                    'None
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return True
    End Function
    '===============
    Private Shared Function StraightLineMethod_Day(ByVal typDeprCalcValues As cls_DeprCalcValues, ByVal typConnection As clsConnectionVars) As Decimal

        ' Spreads the remaining base evenly over the days left to DeprEndDate and charges this
        ' period's days. Example: 12000 base, start Jan 1 not yet charged, end Dec 31 of a
        ' 365-day year: 364 + 1 = 365 days, so a 31-day period gets 12000 / 365 * 31 =
        ' 1019.18.
        Try
            Dim intDaysInPeriod, lDaysOfDepr As Integer

            With typDeprCalcValues
                'Get the number of days for the depreciation
                intDaysInPeriod = CalculateDeprDays(typDeprCalcValues, False, typConnection)

                'Get the total days between the last depreciation date (or asset depr start date) and the current depr date (or asset depr end date)
                lDaysOfDepr = CType(DateDiff(DateInterval.Day, .LastDeprDate.Date, .DeprEndDate), Integer)
                ' A DeprEndDate on or before LastDeprDate means nothing is left, and also
                ' keeps the divisor positive.
                If lDaysOfDepr <= 0 Then
                    StraightLineMethod_Day = 0
                Else
                    ' With nothing charged yet LastDeprDate equals the start date and that day
                    ' is still due; otherwise LastDeprDate is the last day already covered.
                    If .LastDeprDate.Date = .DeprStartDate Then lDaysOfDepr += 1 'Add 1 day if the depr is processed at start date level

                    'Get the Result
                    StraightLineMethod_Day = CType((.PurchaseValue - .ResidualValue - .AccumDepr) / lDaysOfDepr * intDaysInPeriod, Decimal)
                End If

            End With

            StraightLineMethod_Day = gcmlFunction.RoundNumber((StraightLineMethod_Day), -1)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
    Private Shared Function StraightLineMethod_Month(ByVal typDeprCalcValues As cls_DeprCalcValues, ByVal typConnection As clsConnectionVars) As Decimal

        ' The remaining base is divided evenly over the months left and charged once per
        ' period. Example: 1200 from Jan 1 to Dec 31 gives 12 months and 100; after January is
        ' charged, 12 - 1 = 11 months share the remaining 1100, again 100.
        Try
            Dim lMonthsForDepr As Integer

            With typDeprCalcValues
                'Get the month difference between the depr start date and the LastDeprDate to get the period from the start of depr
                'to the period of the last depr
                lMonthsForDepr = DeprMonthDiff(.LastDeprDate, .DeprEndDate, typConnection)
                ' The month of LastDeprDate is already charged unless it is still the start
                ' date.
                If .LastDeprDate <> .DeprStartDate Then lMonthsForDepr -= 1
                If lMonthsForDepr <= 0 Then
                    StraightLineMethod_Month = 0
                Else
                    'Get the result (Note that the 1 cent difference is adjusted to the last depr)
                    StraightLineMethod_Month = CType((.PurchaseValue - .ResidualValue - .AccumDepr) / lMonthsForDepr, Decimal)
                End If

            End With

            StraightLineMethod_Month = gcmlFunction.RoundNumber((StraightLineMethod_Month), -1)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
    Private Shared Function StraightLineMethod_Alt(ByVal typDeprCalcValues As cls_DeprCalcValues, ByVal typConnection As clsConnectionVars) As Decimal

        ' Rate-based straight line: each year charges DeprRate percent of cost less residual,
        ' prorated by days in the first year, and the final year charges whatever remains.
        Try
            Dim dCalcDepr, dTotalDepr As Decimal
            Dim intDaysInPeriod, intDaysForDepr, intDaysRemaining As Integer

            With typDeprCalcValues
                If .DeprEndDate <= .LastDeprDate Then
                    StraightLineMethod_Alt = 0
                Else
                    dTotalDepr = CType(.PurchaseValue - .ResidualValue, Decimal)

                    'Get the number of days for the depreciation
                    intDaysInPeriod = CalculateDeprDays(typDeprCalcValues, True, typConnection)

                    'Get the total days between the last depreciation date (or asset depr start date) and the current depr date (or asset depr end date)
                    Select Case .Period.YearID
                        'For the first of the year
                        Case Is = .StartGLYearID
                            ' Case order matters: when start and end fall in the same GL year
                            ' this first-year branch applies. Example: 10000 at rate 20 is
                            ' 2000 a year; starting Jul 1 in a 365-day year leaves 184 days,
                            ' so 2000 / 365 * 184 = 1008.22 for the year.
                            dCalcDepr = CType((dTotalDepr) * (.DeprRate) / 100.0, Decimal)
                            intDaysForDepr = CType(DateDiff(DateInterval.Day, .GLYearStartDate, .GLYearEndDate) + 1, Integer)
                            intDaysRemaining = CType(DateDiff(DateInterval.Day, .DeprStartDate, .GLYearEndDate) + 1, Integer)
                            dCalcDepr = CType((dCalcDepr / intDaysForDepr) * intDaysRemaining, Decimal)

                            'Determine if the depreciation is in the GL End Date, if the periods depreciation is different a
                            'rounding adjustment is done
                            If .Period.PeriodEndDate.Date = .GLYearEndDate Then
                                StraightLineMethod_Alt = CType(dCalcDepr - .YTDDepr, Decimal)
                            Else
                                ' Per period this is the yearly daily rate times days in the
                                ' period; a 31-day period gets 169.86 in the example above.
                                StraightLineMethod_Alt = CType((dCalcDepr / intDaysRemaining) * intDaysInPeriod, Decimal)
                            End If
                        Case Is = .EndGLYearID
                            dTotalDepr = CType(dTotalDepr - .AccumDepr, Decimal)
                            ' The remaining base is spread over the days from LastDeprDate to
                            ' DeprEndDate, both counted.
                            intDaysRemaining = CType(DateDiff(DateInterval.Day, .LastDeprDate, .DeprEndDate) + 1, Integer)
                            If intDaysRemaining <= 0 Or dTotalDepr < 0 Then
                                StraightLineMethod_Alt = 0
                            Else
                                StraightLineMethod_Alt = CType(dTotalDepr / intDaysRemaining * intDaysInPeriod, Decimal)
                            End If
                        Case Else
                            dCalcDepr = CType((dTotalDepr) * (.DeprRate) / 100.0, Decimal)
                            'Determine if the depreciation is in the GL End Date, if the periods depreciation is different a
                            'rounding adjustment is done
                            If .Period.PeriodEndDate.Date = .GLYearEndDate Then
                                StraightLineMethod_Alt = CType(dCalcDepr - .YTDDepr, Decimal)
                            Else
                                dTotalDepr = CType(dCalcDepr - .YTDDepr, Decimal)
                                ' This count has no +1, so it covers the days after
                                ' LastDeprDate up to the year end.
                                intDaysRemaining = CType(DateDiff(DateInterval.Day, .LastDeprDate, .GLYearEndDate), Integer)
                                StraightLineMethod_Alt = CType(dTotalDepr / intDaysRemaining * intDaysInPeriod, Decimal)
                            End If
                    End Select
                End If
            End With

            StraightLineMethod_Alt = gcmlFunction.RoundNumber((StraightLineMethod_Alt), -1)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
    Private Shared Function DecliningBalanceMethod_Day(ByVal typDeprCalcValues As cls_DeprCalcValues, ByVal typConnection As clsConnectionVars) As Decimal

        Try
            Dim dTotalDeprBase, dAccumDepr, dAnnualDepr As Decimal
            Dim intDaysInPeriod, intDaysForDepr, intTotalDays As Integer

            With typDeprCalcValues
                'Get the remaining depr base (cost - residual - accumdepr)
                dTotalDeprBase = CType(.PurchaseValue - .ResidualValue - .AccumDepr, Decimal)
                If dTotalDeprBase <= 0 Then
                    DecliningBalanceMethod_Day = 0
                Else
                    'Get the number of days for the depreciation
                    intDaysInPeriod = CalculateDeprDays(typDeprCalcValues, True, typConnection)

                    'Get the total days for the whole year
                    If .Period.YearID = .StartGLYearID Then
                        intTotalDays = CType(DateDiff(DateInterval.Day, .GLYearStartDate, .GLYearEndDate) + 1, Integer)
                        intDaysForDepr = CType(DateDiff(DateInterval.Day, .DeprStartDate, .GLYearEndDate) + 1, Integer)
                        dAnnualDepr = CType((.PurchaseValue - .InitialDepr) * .DeprRate / 100.0, Decimal)
                        ' intDaysForDepr cancels out, so this equals dAnnualDepr /
                        ' intTotalDays * intDaysInPeriod. Example: cost 10000, no initial
                        ' depreciation, rate 40, 365-day year: 4000 / 365 * 30 = 328.77 for a
                        ' 30-day period.
                        DecliningBalanceMethod_Day = CType((((dAnnualDepr / intTotalDays) * intDaysForDepr) / intDaysForDepr * intDaysInPeriod), Decimal)
                    Else
                        'Get the deprbase value (purchase cost - Accumulated Depr for the past year (accum-ytd))
                        dAccumDepr = CType(.AccumDepr - .YTDDepr, Decimal)
                        intDaysForDepr = CType(DateDiff(DateInterval.Day, .Period.PeriodStartDate, .GLYearEndDate) + 1, Integer)
                        ' The annual charge is the rate on cost less depreciation at the start
                        ' of the year; residual value is left out here and only enters through
                        ' the cap below. Example: cost 10000, 4000 accumulated before this
                        ' year, rate 40: 6000 * 40 / 100 = 2400.
                        dAnnualDepr = CType((.PurchaseValue - dAccumDepr) * .DeprRate / 100.0, Decimal)
                        ' What is still due for the year is spread over the days from this
                        ' period's start to the year end, so later periods absorb differences
                        ' in earlier ones. Example: 2400 due, nothing YTD, 365 days left,
                        ' 31-day period: 203.84.
                        DecliningBalanceMethod_Day = CType(dAnnualDepr - .YTDDepr, Decimal) / intDaysForDepr * intDaysInPeriod
                    End If

                    'Check if the depr is higher than the total base (this is to avoid going negative for the current year)
                    If DecliningBalanceMethod_Day > dTotalDeprBase - _dWriteOffAmount Then
                        DecliningBalanceMethod_Day = dTotalDeprBase
                    End If
                End If
            End With

            DecliningBalanceMethod_Day = gcmlFunction.RoundNumber((DecliningBalanceMethod_Day), -1)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
    Private Shared Function DecliningBalanceMethod_Month(ByVal typDeprCalcValues As cls_DeprCalcValues, ByVal typConnection As clsConnectionVars) As Decimal

        Try
            Dim dTotalDeprBase, dAccumDepr As Decimal
            Dim lMonthsForDepr As Integer

            With typDeprCalcValues
                'Get the remaining depr base (cost - residual - accumdepr)
                dTotalDeprBase = CType(.PurchaseValue - .ResidualValue - .AccumDepr, Decimal)
                dAccumDepr = CType(.AccumDepr - .YTDDepr, Decimal)
                If dTotalDeprBase <= 0 Then
                    DecliningBalanceMethod_Month = 0
                Else
                    'Get the months for the depreciation (since the declining balance only depr by months)
                    If .Period.YearID = .EndGLYearID Then
                        ' Months from this period through DeprEndDate, both counted. Example:
                        ' a period ending Oct 31 and an end date of Dec 31 give 3, so a
                        ' remaining base of 900 is charged 300.
                        lMonthsForDepr = DeprMonthDiff(.Period.PeriodEndDate, .DeprEndDate, typConnection)
                        If lMonthsForDepr <= 0 Then 'Return all the remaining depr
                            DecliningBalanceMethod_Month = dTotalDeprBase
                        Else
                            DecliningBalanceMethod_Month = CType(dTotalDeprBase / lMonthsForDepr, Decimal)
                        End If
                    Else
                        ' Non-final years charge one twelfth of the annual rate on the
                        ' start-of-year balance. Example: cost 10000, 2000 accumulated before
                        ' this year, rate 30: 8000 * 30 / 100 / 12 = 200.
                        DecliningBalanceMethod_Month = CType((.PurchaseValue - dAccumDepr) * .DeprRate / 100.0 / 12, Decimal)
                    End If

                    ' This cap has no write-off margin, so the charge never goes past the
                    ' remaining base.
                    If DecliningBalanceMethod_Month > dTotalDeprBase Then
                        DecliningBalanceMethod_Month = dTotalDeprBase
                    End If
                End If

            End With

            DecliningBalanceMethod_Month = gcmlFunction.RoundNumber((DecliningBalanceMethod_Month), -1)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
    Shared Function SumOfYearsMethod_Month(ByVal typDeprCalcValues As cls_DeprCalcValues, ByVal typConnection As clsConnectionVars) As Decimal

        Try
            Dim lTotalDeprMonths, lTotalMonths As Integer
            Dim intRemainingMonths, intRemainingYearsForDepr, intTotalMonths As Integer
            Dim dDepr As Decimal
            Dim dTotalDeprBase As Decimal

            With typDeprCalcValues
                'Get the remaining balance (nbv depr base)
                dTotalDeprBase = CType(.PurchaseValue - .ResidualValue - .AccumDepr, Decimal)
                If dTotalDeprBase <= 0 Then
                    SumOfYearsMethod_Month = 0
                Else
                    'Get the depr base (nbv + YTDDepr) value this will be the base to use to compute for all the future year
                    'depr calculation
                    dDepr = CType(.PurchaseValue - .ResidualValue - .AccumDepr + .YTDDepr, Decimal)

                    'Get the total number of months for depreciation for the year
                    intRemainingYearsForDepr = DeprMonthDiff(.LastDeprDate, .GLYearEndDate, typConnection)
                    ' Same rule as the straight-line month count: the month of LastDeprDate is
                    ' excluded once charging has begun.
                    If .LastDeprDate <> .DeprStartDate Then intRemainingYearsForDepr -= 1

                    'Get the total remaining months for depreciation
                    intRemainingMonths = DeprMonthDiff(.LastDeprDate, .DeprEndDate, typConnection)
                    If .LastDeprDate <> .DeprStartDate Then intRemainingMonths -= 1

                    'Get the total remaining years to be depreciated
                    intTotalMonths = CType(Round(((intRemainingMonths - intRemainingYearsForDepr) / 12) + 0.49) + 1, Integer)

                    'Get the sum of the remaining years' digits
                    For Ctr As Integer = 1 To intTotalMonths
                        lTotalDeprMonths += Ctr
                    Next

                    'Determine the number of months for this period depreciation
                    If .Period.YearID = .EndGLYearID Then
                        ' In the final GL year the remaining charge is spread over the months
                        ' left to DeprEndDate rather than to the year end.
                        lTotalMonths = intRemainingMonths
                    Else
                        lTotalMonths = intRemainingYearsForDepr
                    End If

                    'Get the result
                    If lTotalMonths <= 0 Then
                        SumOfYearsMethod_Month = 0
                    Else
                        ' Recomputing from the start-of-year balance each year reproduces the
                        ' sum-of-years schedule. Example: base 6000 over 36 months from Jan 1
                        ' gives digits 1 to 3 summing to 6, so year one is 6000 * 3 / 6 =
                        ' 3000, or 250 a month; year two starts from 3000 with digits summing
                        ' to 3, giving 3000 * 2 / 3 = 2000.
                        SumOfYearsMethod_Month = CType((((dDepr / lTotalDeprMonths) * intTotalMonths) - .YTDDepr) / lTotalMonths, Decimal)
                    End If

                    'Check if the depr is higher than the total base (this is to avoid going negative for the current year)
                    If SumOfYearsMethod_Month > dTotalDeprBase Then
                        SumOfYearsMethod_Month = dTotalDeprBase
                    End If
                End If
            End With

            SumOfYearsMethod_Month = gcmlFunction.RoundNumber((SumOfYearsMethod_Month), -1)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
    Private Shared Function CalculateDeprDays(ByVal typDeprCalcValues As cls_DeprCalcValues, ByVal bNoEndDate As Boolean, ByVal typConnection As clsConnectionVars) As Integer

        ' Returns the days of the GL period inside the depreciation span, both ends counted.
        ' Example: a period of Mar 1 to 31 with a start date of Mar 10 gives 22. A period
        ' wholly before or after the span returns its full length.
        Try
            With typDeprCalcValues
                'Determine if depr start date is inside the GL period
                If (.DeprStartDate >= .Period.PeriodStartDate) And (.DeprStartDate <= .Period.PeriodEndDate) Then
                    'Determine if the depr end date is also inside the GL period
                    If ((.DeprEndDate >= .Period.PeriodStartDate) And (.DeprEndDate <= .Period.PeriodEndDate)) Then
                        CalculateDeprDays = CType(DateDiff(DateInterval.Day, .DeprStartDate, .DeprEndDate) + 1, Integer)
                        Return CalculateDeprDays
                    End If
                    CalculateDeprDays = CType(DateDiff(DateInterval.Day, .DeprStartDate, .Period.PeriodEndDate) + 1, Integer)
                    Return CalculateDeprDays
                End If

                'Determine if depr end date is inside the GL period
                If ((.DeprEndDate >= .Period.PeriodStartDate) And (.DeprEndDate <= .Period.PeriodEndDate)) And Not bNoEndDate Then
                    ' With bNoEndDate True an end date inside the period is ignored unless the
                    ' start date is inside too, because the first branch does not check the
                    ' flag.
                    CalculateDeprDays = CType(DateDiff(DateInterval.Day, .Period.PeriodStartDate, .DeprEndDate) + 1, Integer)
                    Return CalculateDeprDays
                End If

                'return the whole days in the period
                CalculateDeprDays = CType(DateDiff(DateInterval.Day, .Period.PeriodStartDate, .Period.PeriodEndDate) + 1, Integer)
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
    Shared Function DeprMonthDiff(ByVal dteStartDate As DateTime, ByVal dteEndDate As DateTime, ByVal typConnection As clsConnectionVars) As Integer


        ' Counts calendar months from the start month through the end month, both included;
        ' days and times are ignored. Jan 15 to Dec 1 of the same year gives 12, the same
        ' month gives 1, an end one month before the start gives 0 and earlier ends give
        ' negatives, which callers treat as nothing left.
        Try

            Dim Years As Integer
            Dim Months As Integer
            Dim ReturnValue As Integer

            'Get the year difference
            Years = dteEndDate.Year - dteStartDate.Year

            'Get the month difference
            Months = dteEndDate.Month - dteStartDate.Month + 1
            ' After the +1 the month difference runs from -10 to 12; borrowing a year keeps
            ' the total right. Example: December to January of the next year gives 1 year and
            ' -10, adjusted to 0 years and 2 months.
            If Months < 0 Then
                Years = Years - 1
                Months = Months + 12
            End If

            'Calculate the difference
            ReturnValue = Years * 12 + Months

            Return ReturnValue

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '===============
End Class
