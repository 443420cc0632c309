' Plans daily cycle counts for warehouses. The all-warehouse overload reads each warehouse with
' UseCycleCounting = 1 and hands it to the per-warehouse overload. That overload loads candidate
' products, groups them by principal and category, and asks GetNumProductsToCount how many to
' count on the generation date. It then picks that many products at random into one saved header
' per group. GetNumProductsToCount combines the product count, the category's MinCounts, the
' principal's CycleCountLength and the weekdays from GetCountingDays, and adjusts the result with
' DoesPreviousExtraCountExist and GetNumberOfExistingCycleCounts. Progress goes out through the
' two events, the shared _bAbort flag stops a run between stages, and failures go to Err_Handler
' instead of being thrown.
Imports System.Web
Imports DBConnector

Public Class clsCycleCountGeneration

    ''' <summary>
    ''' Dictionary key for grouping products. As a structure it compares by value over both fields,
    ''' so every row with the same principal and category lands in the same list.
    ''' </summary>
    Private Structure CountKey

        Public PrincipalID As Long
        Public CategoryID As Long

    End Structure

    ''' <summary>
    ''' Raised with a localized message at the start of each stage of the per-warehouse run.
    ''' </summary>
    Public Event StatusChanged(ByVal sender As Object, ByVal e As StatusUpdatedEventArgs)
    ''' <summary>
    ''' Raised by the per-warehouse overload with 0 when there are no products or the run is
    ''' aborted, otherwise with the total lines created. It is not raised when a query fails or an
    ''' exception is caught. A multi-warehouse run can raise it once per warehouse.
    ''' </summary>
    Public Event GenerationComplete(ByVal sender As Object, ByVal e As GenerationCompletedEventArgs)

    Public Class StatusUpdatedEventArgs

        Inherits EventArgs

        Public Message As String

        Public Sub New(ByVal sMessage As String)
            Message = sMessage
        End Sub

    End Class

    Public Class GenerationCompletedEventArgs

        Inherits EventArgs
        Public NumberCountsGenerated As Integer
        Public Sub New(ByVal iNumberCountsGenerated As Integer)
            NumberCountsGenerated = iNumberCountsGenerated
        End Sub
    End Class

    ''' <summary>
    ''' Nothing in this class resets the flag, so after Abort every later run on the same instance
    ''' stops at its first check.
    ''' </summary>
    Private _bAbort As Boolean = False

    ''' <summary>
    ''' Only sets the flag. Headers already saved in the current run stay saved, because the flag is
    ''' read only between stages.
    ''' </summary>
    Public Sub Abort()
        _bAbort = True
    End Sub

    ''' <summary>
    ''' Entry point for all warehouses. An empty warehouse list does nothing and raises no events; a
    ''' query error is logged.
    ''' </summary>
    Public Sub GenerateCycleCounts(ByVal typConnection As clsConnectionVars, ByVal dteGenerationDate As DateTime, lDefaultCategoryID As Long)

        Try

            Dim sSQL As String = "SELECT ID FROM WMS_Warehouse WHERE UseCycleCounting = " & 1
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False

                    For Each dr As DataRow In ds.Tables(0).Rows

                        ' The ID is converted to Long to pick the per-warehouse overload. The
                        ' principal filter is left at its default of 0.
                        GenerateCycleCounts(typConnection, dr("ID"), dteGenerationDate, lDefaultCategoryID)

                        If _bAbort Then Exit For

                    Next

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Per-warehouse generation. lPrincipalID is passed unchanged into the product-loading query.
    ''' Saving happens per group inside the loop, so an abort or exception partway leaves the
    ''' earlier headers in place.
    ''' </summary>
    Public Sub GenerateCycleCounts(ByVal typConnection As clsConnectionVars, ByVal lWarehouseID As Long, ByVal dteGenerationDate As DateTime, lDefaultCategoryID As Long, Optional lPrincipalID As Long = 0)

        Try

            Dim sSQL As String = ""
            Dim ds As DataSet
            Dim dctPrincipalProducts As New Dictionary(Of CountKey, List(Of Long))
            Dim lstProductIDs As New List(Of Long)
            Dim Key As CountKey = New CountKey
            Dim iNumProductsToCount As Integer
            Dim iNextIndex As Integer
            Dim cycleCountHeader As cls_WMS_CycleCountHeader
            Dim cycleCountLine As cls_WMS_CycleCountLine
            Dim iNumCountsGenerated As Integer

            Dim sSetup As cls_WMS_CycleCountSetup
            ' The setup is read once per call, and its UngradedOnlyFlag is copied to every header
            ' created in this run.
            sSetup = clsCycleCountSetup.GetWMS_CycleCountSetup(typConnection)

            'Get Load of products
            sSQL = "SELECT * FROM dbo.GetCycleCountProducts(" & lWarehouseID & ", " & typConnection.dbcConnector.Date2SQL(dteGenerationDate) & ", " & lPrincipalID & ")"
            ' The generation date is formatted for the query by Date2SQL; the rows must carry
            ' PrincipalID, CycleCountCategoryID and ProductID.
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            RaiseEvent StatusChanged(Me, New StatusUpdatedEventArgs(typConnection.chlHandler.GetMLMessage("clsCycleCountGeneration_1")))

            ' An empty result reports completion with 0. A query error is logged and exits without
            ' raising GenerationComplete.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.True

                    RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                    Exit Sub

                Case TrueFalseErrorType.False

                    'Carry on

                Case TrueFalseErrorType.Error

                    'Log message
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub

            End Select

            If _bAbort Then

                RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                Exit Sub

            End If

            ' Each row appends its ProductID to the list for its principal and category. For
            ' example, rows (P1,C2,10), (P1,C2,11) and (P1,C3,12) give two keys, with lists
            ' [10,11] and [12]. A ProductID repeated within a group is appended twice.
            For Each dr As DataRow In ds.Tables(0).Rows

                Key = New CountKey
                Key.PrincipalID = dr("PrincipalID")
                Key.CategoryID = dr("CycleCountCategoryID")

                If Not dctPrincipalProducts.ContainsKey(Key) Then

                    lstProductIDs = New List(Of Long)
                    dctPrincipalProducts.Add(Key, lstProductIDs)

                End If

                dctPrincipalProducts(Key).Add(dr("ProductID"))

            Next

            'Generate Lines
            RaiseEvent StatusChanged(Me, New StatusUpdatedEventArgs(typConnection.chlHandler.GetMLMessage("clsCycleCountGeneration_2")))

            ' The loop reuses the outer Key variable. Only the lists change inside the loop, never
            ' the dictionary's keys, so enumerating Keys stays valid.
            For Each Key In dctPrincipalProducts.Keys

                If _bAbort Then

                    RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                    Exit Sub

                End If

                ' The daily quota comes from the database for each group. A result of 0 skips the
                ' group entirely, so no empty header is created.
                iNumProductsToCount = GetNumProductsToCount(lWarehouseID, Key.PrincipalID, Key.CategoryID, dteGenerationDate, lDefaultCategoryID, typConnection)

                If iNumProductsToCount > 0 Then

                    ' Capping at the list size keeps the picking loop from running past the
                    ' products actually available.
                    If iNumProductsToCount > dctPrincipalProducts(Key).Count Then iNumProductsToCount = dctPrincipalProducts(Key).Count

                    ' A fresh header per group means a principal with products in two categories
                    ' gets two headers for the same date.
                    cycleCountHeader = New cls_WMS_CycleCountHeader
                    cycleCountHeader.CountDate = dteGenerationDate
                    cycleCountHeader.WarehouseID = lWarehouseID
                    cycleCountHeader.PrincipalID = Key.PrincipalID
                    cycleCountHeader.UngradedOnlyFlag = sSetup.UngradedOnlyFlag

                    ' Picks without replacement: each pick removes the product from the list, so
                    ' one header never holds the same list entry twice.
                    For i As Integer = 0 To iNumProductsToCount - 1

                        'Pick random product
                        Dim iHighestRandomIndex As Integer = iNumProductsToCount * 3
                        ' The random window is 0 to min(3 × quota, last index), recomputed as the
                        ' list shrinks. With a quota of 5 and 40 products the index is drawn from
                        ' 0..15; with 8 products, from 0..7. Products early in the list are
                        ' therefore favoured when the list is much longer than the quota.
                        If iHighestRandomIndex > dctPrincipalProducts(Key).Count - 1 Then iHighestRandomIndex = dctPrincipalProducts(Key).Count - 1

                        iNextIndex = clsCommonFunctions.GetRandom(0, iHighestRandomIndex)

                        cycleCountLine = New cls_WMS_CycleCountLine
                        cycleCountLine.PrincipalID = Key.PrincipalID
                        cycleCountLine.ProductID = dctPrincipalProducts(Key)(iNextIndex)
                        dctPrincipalProducts(Key).RemoveAt(iNextIndex)

                        cycleCountHeader.CycleCountLines.Add(cycleCountLine)
                        ' Counts lines across every header for this warehouse; this total is what
                        ' GenerationComplete reports.
                        iNumCountsGenerated = iNumCountsGenerated + 1

                    Next

                    'Save header
                    If cycleCountHeader.CycleCountLines.Count > 0 Then

                        ' A positive ID is updated and marked active; any other header is inserted
                        ' as new.
                        If cycleCountHeader.ID > 0 Then

                            cycleCountHeader.Active = YesNoType.Yes
                            clsCycleCountHeader.UpdateWMS_CycleCountHeader(cycleCountHeader, typConnection)

                        Else

                            clsCycleCountHeader.InsertWMS_CycleCountHeader(cycleCountHeader, typConnection)

                        End If

                    End If

                End If

            Next

            ' An abort after the loop still reports 0, even though headers were already saved
            ' above.
            If _bAbort Then

                RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                Exit Sub

            End If

            'Update Core System Info
            RaiseEvent StatusChanged(Me, New StatusUpdatedEventArgs(typConnection.chlHandler.GetMLMessage("clsCycleCountGeneration_3")))
            ' Only a run that is not aborted reports the real line total.
            RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(iNumCountsGenerated))

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#Region "Get How Many Products Should be Counted"
    ''' <summary>
    ''' Daily quota for one principal and category. Worked example: 100 products × MinCounts 1 ÷ 7
    ''' counting days = 14.2857. That floors to 14, and the 0.2857 remainder gives floor(1/0.2857) =
    ''' 3 days to look back; if no extra was counted there, the quota becomes 15. Lines already
    ''' generated for the date are then subtracted, and the result is clamped at 0. Every failure
    ''' returns 0.
    ''' </summary>
    Private Function GetNumProductsToCount(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lCategoryID As Long, ByVal dteGenerationDate As DateTime, lDefaultCategoryID As Long, ByVal typConnection As clsConnectionVars) As Integer

        Try

            'Get the Number of Products Within the Category
            Dim sSQL As String = ""
            ' Only stock with non-zero SOHQty counts. A product's own category wins when it is
            ' positive; otherwise the product-warehouse category is used.
            sSQL = "SELECT COUNT(WMS_ProdWH.ID) AS NumProducts FROM WMS_ProdWH "
            sSQL &= " INNER JOIN Product ON Product.ID = WMS_ProdWH.ProductID "
            sSQL &= " WHERE WMS_ProdWH.WarehouseID  = " & lWarehouseID
            sSQL &= " AND WMS_ProdWH.PrincipalID = " & lPrincipalID
            sSQL &= " AND WMS_ProdWH.SOHQty <> 0 "
            sSQL &= " AND ((Product.CycleCountCategoryID > 0 AND Product.CycleCountCategoryID = " & lCategoryID & ")"
            sSQL &= " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = " & lCategoryID & ")"

            ' The default category also takes products with no category at either level, so those
            ' are not left out of every quota.
            If lCategoryID = lDefaultCategoryID Then
                sSQL &= " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = 0)"
            End If

            sSQL &= " )"

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim iNumProducts As Integer

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                ' An empty result leaves iNumProducts at 0, so the rate becomes 0 and the quota
                ' ends at 0 after clamping.
                Case TrueFalseErrorType.True

                    'Carry on

                Case TrueFalseErrorType.False

                    If Not IsDBNull(ds.Tables(0).Rows(0).Item("NumProducts")) Then iNumProducts = ds.Tables(0).Rows(0).Item("NumProducts")
                    If iNumProducts = 0 Then Return 0

                Case TrueFalseErrorType.Error

                    'Log the error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0

            End Select

            'Get the Cycle Count Category
            Dim iMinCounts As Integer

            'Get the Minimum times the category should be counted. 
            Dim typCategory As cls_WMS_CycleCountCategory
            ' MinCounts is the number of times each product should be counted per cycle; it
            ' multiplies the product count below.
            typCategory = clsCycleCountCategory.GetWMS_CycleCountCategory(lCategoryID, typConnection)
            iMinCounts = typCategory.MinCounts

            'Get Cycle Count Length form Principal Table
            Dim typPrinc As cls_WMS_Principal
            typPrinc = clsPrincipal.GetPrincipal(typConnection, lPrincipalID, True)
            Dim iCycleLen As Integer = typPrinc.CycleCountLength
            ' The list holds DayOfWeek values. With no configuration row it is empty, so no day
            ' matches and the method returns 0 below.
            Dim lstCountableDays As List(Of Integer) = GetCountingDays(lPrincipalID, lWarehouseID, typConnection)
            Dim iNumCountDays As Integer

            'Get the Number of Days in the Counting Cycle which can possibly be Counting days
            For i As Integer = 0 To iCycleLen - 1

                ' Checks iCycleLen dates, starting with the generation date itself. Each date
                ' counts when its weekday is an allowed counting day.
                If lstCountableDays.Contains(dteGenerationDate.AddDays(i).DayOfWeek) Then iNumCountDays = iNumCountDays + 1

            Next

            ' Also covers a CycleCountLength of 0 or less, and prevents the division by zero that
            ' follows.
            If iNumCountDays = 0 Then Return 0

            'Now: 100 Products * 1 Count/Cycle divided by 7 Countable Days = 14.3
            Dim dNumPerCountDay As Decimal = ((iNumProducts * iMinCounts) / iNumCountDays)

            'So some days there will be 14 (Rounddown) and a few will have 15
            Dim iNumPerCountDayRounddown As Integer = Math.Floor(dNumPerCountDay)


            'May be uneven so 15 days in a year is not 14 then 15 but 15 and 14 randomly
            dNumPerCountDay = dNumPerCountDay - iNumPerCountDayRounddown

            ' dNumPerCountDay now holds only the fractional remainder, between 0 and 1. A
            ' whole-number rate skips the roll-up check.
            If dNumPerCountDay > 0 Then

                ' Number of counting days between extras: a remainder of 0.2857 gives 3, 0.6 gives
                ' 1 and 0.05 gives 20. Because the remainder is below 1, this is always at least
                ' 1.
                Dim iGenDaysSincePrevRollUp As Integer = Math.Floor(1 / dNumPerCountDay)

                'If extra should have been counted previously 
                If Not DoesPreviousExtraCountExist(lCategoryID, lPrincipalID, dteGenerationDate, lWarehouseID, lDefaultCategoryID, iGenDaysSincePrevRollUp, lstCountableDays, iNumPerCountDayRounddown, typConnection) Then

                    'Roll up an extra
                    iNumPerCountDayRounddown = iNumPerCountDayRounddown + 1

                End If

            End If

            'Check if Stocktake for cycle count reduces count for that day
            iNumPerCountDayRounddown = iNumPerCountDayRounddown - GetNumberOfExistingCycleCounts(lCategoryID, lPrincipalID, dteGenerationDate, lWarehouseID, lDefaultCategoryID, typConnection)

            ' Clamped because days that already hold more lines than the quota would otherwise
            ' produce a negative number.
            If iNumPerCountDayRounddown < 0 Then iNumPerCountDayRounddown = 0

            ' For example, a quota of 15 with 10 lines already on headers for the date returns 5,
            ' so rerunning on the same date tops up rather than doubling.
            Return iNumPerCountDayRounddown

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0

        End Try

    End Function
    ''' <summary>
    ''' Counts lines already on headers for the same warehouse, principal and CountDate whose
    ''' products fall in the category, using the same category rule as the product count. The join
    ''' to WMS_ProdWH supplies the fallback category column. Empty results, errors and exceptions
    ''' all yield 0, which means no reduction.
    ''' </summary>
    Private Function GetNumberOfExistingCycleCounts(ByVal lCategoryID As Long, ByVal lPrincipalID As Long, ByVal dteGenerationDate As DateTime, ByVal lWarehouseID As Long, lDefaultCategoryID As Long, ByVal typConnection As clsConnectionVars) As Integer

        Dim iNumCounts As Integer = 0
        Try

            Dim sSQL As String = ""
            sSQL = "SELECT COUNT(WMS_CycleCountLine.ID) AS NumCounts "
            sSQL &= " FROM WMS_CycleCountLine "
            sSQL &= " INNER JOIN WMS_CycleCountHeader ON WMS_CycleCountHeader.ID = WMS_CycleCountLine.CycleCountID "
            sSQL &= " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = WMS_CycleCountLine.ProductID "
            sSQL &= " AND WMS_ProdWH.PrincipalID = WMS_CycleCountLine.PrincipalID "
            sSQL &= " AND WMS_ProdWH.WarehouseID = WMS_CycleCountHeader.WarehouseID "

            sSQL &= " INNER JOIN Product ON Product.ID = WMS_CycleCountLine.ProductID "

            sSQL &= " WHERE WMS_CycleCountLine.PrincipalID = " & lPrincipalID
            sSQL &= " AND WMS_CycleCountHeader.WarehouseID = " & lWarehouseID
            sSQL &= " AND WMS_CycleCountHeader.CountDate = " & typConnection.dbcConnector.Date2SQL(dteGenerationDate)
            sSQL &= " AND ((Product.CycleCountCategoryID > 0 AND Product.CycleCountCategoryID = " & lCategoryID & ")"
            sSQL &= " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = " & lCategoryID & ")"

            If lCategoryID = lDefaultCategoryID Then
                sSQL &= " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = 0)"
            End If

            sSQL &= " )"

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.True

                    'Carry on

                Case TrueFalseErrorType.False

                    If Not IsDBNull(ds.Tables(0).Rows(0).Item("NumCounts")) Then iNumCounts = ds.Tables(0).Rows(0).Item("NumCounts")

                Case TrueFalseErrorType.Error

                    'Log the error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return iNumCounts

    End Function

    ''' <summary>
    ''' Decides whether a rolled-up extra was already counted recently. It walks back day by day
    ''' from the day before the generation date until iNumCountDaysPrev counting days have been
    ''' found. For example, a Monday with Mon–Fri valid and 3 days to look back stops on the
    ''' previous Wednesday. It then looks for stocktake summaries since that date. A False result,
    ''' including on error, makes the caller add the extra.
    ''' </summary>
    Private Function DoesPreviousExtraCountExist(ByVal lCategoryID As Long, ByVal lPrincipalID As Long, ByVal dteGenerationDate As DateTime, ByVal lWarehouseID As Long, lDefaultCategoryID As Long, ByVal iNumCountDaysPrev As Integer, lstValidDays As List(Of Integer), iExpectedCount As Integer, typConnection As clsConnectionVars) As Boolean

        Dim iLoopCount As Integer

        Try

            'Get the last rollup day of the cycle count.

            Dim sSQL As String = ""

            'Get the Number of Countable Days Gone Back
            Dim iNumCountDaysCalculated As Integer
            Dim dteCurCalculatorDate As Date

            While iNumCountDaysCalculated < iNumCountDaysPrev

                iLoopCount = iLoopCount + 1
                dteCurCalculatorDate = dteGenerationDate.AddDays(iLoopCount * -1)

                If lstValidDays.Contains(dteCurCalculatorDate.DayOfWeek) Then

                    iNumCountDaysCalculated = iNumCountDaysCalculated + 1

                End If

                ' Caps the walk at about 200 days, so an empty or sparse weekday list cannot loop
                ' forever; the query then uses the last date reached.
                If iLoopCount > 200 Then Exit While

            End While


            sSQL = "SELECT * FROM (" & vbCrLf

            sSQL &= " SELECT COUNT(StocktakeCycleCountSummary.ID) AS NumCounts, Stocktake.LastUpdated " & vbCrLf
            sSQL &= " FROM StocktakeCycleCountSummary " & vbCrLf
            sSQL &= " INNER JOIN Stocktake ON Stocktake.ID = StocktakeCycleCountSummary.StocktakeID  " & vbCrLf
            sSQL &= " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = StocktakeCycleCountSummary.ProductID " & vbCrLf
            sSQL &= " AND WMS_ProdWH.PrincipalID = StocktakeCycleCountSummary.PrincipalID " & vbCrLf
            sSQL &= " AND WMS_ProdWH.WarehouseID = Stocktake.WarehouseID " & vbCrLf

            sSQL &= " INNER JOIN Product ON Product.ID = StocktakeCycleCountSummary.ProductID " & vbCrLf

            sSQL &= " WHERE StocktakeCycleCountSummary.PrincipalID = " & lPrincipalID & vbCrLf
            sSQL &= " AND Stocktake.WarehouseID = " & lWarehouseID & vbCrLf
            ' Stocktakes are matched by LastUpdated on or after the earliest look-back date, with
            ' the same category rule as the other queries.
            sSQL &= " AND Stocktake.LastUpdated >= " & typConnection.dbcConnector.Date2SQL(dteCurCalculatorDate) & vbCrLf
            sSQL &= " AND ((Product.CycleCountCategoryID > 0 AND Product.CycleCountCategoryID = " & lCategoryID & ")" & vbCrLf
            sSQL &= " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = " & lCategoryID & ")" & vbCrLf

            If lCategoryID = lDefaultCategoryID Then
                sSQL &= " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = 0)" & vbCrLf
            End If

            sSQL &= " )" & vbCrLf

            ' Summaries are grouped by the exact LastUpdated value, so each stocktake update is
            ' judged on its own.
            sSQL &= " GROUP BY Stocktake.LastUpdated " & vbCrLf
            ' Keeps only groups with more counts than the floored daily quota, that is, updates
            ' that already included an extra product.
            sSQL &= " ) AS Lines WHERE NumCounts > " & iExpectedCount & vbCrLf

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.True


                Case TrueFalseErrorType.False

                    'There was a previous count in the previous period
                    Return True

                Case TrueFalseErrorType.Error

                    'Log the error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select

            'Previous was not counted sufficiently
            Return False

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Turns the first WMS_CycleCountDays row for the principal and warehouse into DayOfWeek
    ''' values. A missing row, a query error or an exception gives an empty list, which the caller
    ''' treats as having no counting days.
    ''' </summary>
    Private Function GetCountingDays(ByVal lPrincipalID As Long, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As List(Of Integer)

        Dim lstResult As New List(Of Integer)
        Dim sSQL As String = ""

        Try

            sSQL = "SELECT * FROM WMS_CycleCountDays WHERE PrincipalID = " & lPrincipalID & " AND WarehouseID = " & lWarehouseID
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.True

                    'Carry on

                Case TrueFalseErrorType.False

                    ' Only the first row is read; any further rows for the same principal and
                    ' warehouse are ignored.
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    If dr("MondayFlag") = YesNoType.Yes Then lstResult.Add(DayOfWeek.Monday)
                    If dr("TuesdayFlag") = YesNoType.Yes Then lstResult.Add(DayOfWeek.Tuesday)
                    If dr("WednesdayFlag") = YesNoType.Yes Then lstResult.Add(DayOfWeek.Wednesday)
                    If dr("ThursdayFlag") = YesNoType.Yes Then lstResult.Add(DayOfWeek.Thursday)
                    If dr("FridayFlag") = YesNoType.Yes Then lstResult.Add(DayOfWeek.Friday)
                    If dr("SaturdayFlag") = YesNoType.Yes Then lstResult.Add(DayOfWeek.Saturday)
                    If dr("SundayFlag") = YesNoType.Yes Then lstResult.Add(DayOfWeek.Sunday)

                Case TrueFalseErrorType.Error

                    'Log the error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstResult

    End Function

#End Region


#Region " Commonly Used Functions "

#End Region

End Class
