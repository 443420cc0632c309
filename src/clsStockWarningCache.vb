' Keeps a per-product, in-memory timeline of end-of-day stock on hand, built from a stock forecast
' DataView, so repeated warning checks need not rebuild it. Callers first test presence through
' the default IsInCache indexer, which also drops entries older than RefreshDataInterval hours.
' When a product is absent, MergeDataViewIntoCache folds the view's rows into dated lines and
' stores them. CollectStockForecastResults then reads the latest line on or before a date and
' returns it only when its stock is zero or below. The product dictionary is the only shared
' state, and errors in the public methods go to the connection's handler instead of propagating.
Imports CentralHandlerLibrary

''' <summary>
''' Cache Object for Searching the back Daily Consolidated Numbers of Product on a specific Warehouse
''' </summary>
''' <remarks></remarks>
Public Class cls_StockForecastWarningCache
    Public ID As Long
    ''' <summary>
    ''' ProductID for these Header
    ''' </summary>
    ''' <remarks></remarks>
    Public ProductID As Long

    ''' <summary>
    ''' Set to Now when the entry is built; SearchForStockForecastWarning expires the entry once
    ''' this timestamp is RefreshDataInterval hours old.
    ''' </summary>
    Public LastCaptureActualData As Date

    ''' <summary>
    ''' Contains the Lines per Transaction Date
    ''' </summary>
    ''' <remarks></remarks>
    Public DateLines As SortedDictionary(Of Date, List(Of cls_StockForecastWarningCacheLine)) = New SortedDictionary(Of Date, List(Of cls_StockForecastWarningCacheLine))
End Class
''' <summary>
''' One end-of-day stock figure for a product; MergeDataViewIntoCache fills it while walking
''' forecast rows and files it in DateLines under its EndOfDay.
''' </summary>
Public Class cls_StockForecastWarningCacheLine

    Public ID As Long
    ''' <summary>
    ''' ProductID for these Header
    ''' </summary>
    ''' <remarks></remarks>
    Public ProductID As Long
    ''' <summary>
    ''' Date-only key under which the line is filed, except for Closing rows, which take the
    ''' preceding row's ETA instead.
    ''' </summary>
    Public EndOfDay As Date
    ''' <summary>
    ''' Running stock on hand: seeded from NetStockAmt on an Initial row or carried over from the
    ''' previous day, then increased by each row's StockIn, StockOut and WIPQty.
    ''' </summary>
    Public SOHQty As Decimal

    Public _ProductCode As String
    Public _ProductDesc As String
End Class
''' <summary>
''' Common Class for Searching the back Daily Consilidated Numbers of Product on a specific Warehouse
''' </summary>
''' <remarks></remarks>
Public Class clsStockWarningCache
    Implements IDisposable

    ''' <summary>
    ''' Maps product ID to its built timeline; an entry is added only after a full pass over the
    ''' view, and removed by expiry, RemoveFromCache or Dispose.
    ''' </summary>
    Private _typProductFWC As Dictionary(Of Long, cls_StockForecastWarningCache) = New Dictionary(Of Long, cls_StockForecastWarningCache)
    Private _lRefreshDataHours As Long = 24
    Public Property RefreshDataInterval As Long
        Get
            Return _lRefreshDataHours
        End Get
        Set(value As Long)
            ' Zero or negative values are ignored, so the last positive interval stays in force
            ' (24 hours by default).
            If value > 0 Then
                _lRefreshDataHours = value

            End If
        End Set
    End Property
    ''' <summary>
    ''' Default indexer, so cache(productID, date, conn) checks presence; reading it can evict a
    ''' stale entry as a side effect.
    ''' </summary>
    Default Public ReadOnly Property IsInCache(ByVal lProductID As Long, ByVal dtOnDate As Date, ByVal typConnection As clsConnectionVars) As Boolean
        Get
            Return SearchForStockForecastWarning(lProductID, dtOnDate, typConnection)
        End Get

    End Property
    ''' <summary>
    ''' Removes all Values from the Cache for the specific product
    ''' </summary>
    ''' <param name="lProductID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveFromCache(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True only when an entry existed and was removed; a missing product or a handled
        ' error returns False.
        Try
            If _typProductFWC.Keys.Contains(lProductID) Then
                _typProductFWC.Remove(lProductID)
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Gets the DataView out of the Stock Forecast Cube and Collect the Actual and GIT amounts over the time during Product on a specific Warehouse
    ''' </summary>
    ''' <param name="lProductID"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Sub MergeDataViewIntoCache(ByVal lProductID As Long, ByVal dtOnDate As Date, ByRef dtvViewStockForecast As DataView, ByVal typConnection As clsConnectionVars)
        Try

            ' A cached product is never rebuilt here; a fresh view is merged only after expiry or
            ' RemoveFromCache has dropped the old entry.
            If _typProductFWC.Keys.Contains(lProductID) Then Return 'Do not aggregate if already present

            If dtvViewStockForecast Is Nothing Then Return

            Dim typCache As New cls_StockForecastWarningCache
            Dim typActualLine As New cls_StockForecastWarningCacheLine
            Dim typActualLines As List(Of cls_StockForecastWarningCacheLine)
            Dim dtActualEOD As Date = Nothing
            typCache.ProductID = lProductID
            typCache.LastCaptureActualData = Now
            ' Sorts the caller's view in place so rows arrive in ETA order within each line type;
            ' the day-change test below relies on dates advancing in order.
            dtvViewStockForecast.Sort = "ProductID, LineType, ETADate "
            For Each drvRow As DataRowView In dtvViewStockForecast
                If typCache.ProductID = drvRow("ProductID") Then

                    Dim typDocumentType As eForecastDocumentType = drvRow("DocumentType")
                    Dim dtETA As Date
                    If Not IsDBNull(drvRow("ETADate")) Then
                        dtETA = drvRow("ETADate")
                        ' While dtActualEOD still holds its default (year 1), it is seeded from
                        ' the first dated row, keeping its time of day; the end of each row later
                        ' sets it date-only.
                        If dtActualEOD.Year <= 1900 Then
                            dtActualEOD = dtETA
                        End If
                    Else
                        dtETA = Nothing
                    End If
                    Select Case typDocumentType
                        ' An Initial row discards the line in progress and starts a new balance
                        ' from NetStockAmt; that line has no EndOfDay yet, so the filing test
                        ' below does not fire for it.
                        Case eForecastDocumentType.Initial
                            dtActualEOD = Nothing
                            typActualLine = New cls_StockForecastWarningCacheLine
                            typActualLine.SOHQty = drvRow("NetStockAmt")
                            typActualLine.ProductID = drvRow("ProductID")
                            typActualLine._ProductCode = drvRow("ProductCode")
                            typActualLine._ProductDesc = drvRow("ProductDesc")

                        Case eForecastDocumentType.Closing

                    End Select
                    Dim dblEOD As Decimal
                    ' AndAlso binds tighter than OrElse: the line is filed when it already has a
                    ' date different from this row's ETA, or when it belongs to another product.
                    ' Example: a 1 Mar line at 95 meets a 2 Mar row, so 95 is filed under 1 Mar
                    ' and a new 2 Mar line starts at 95.
                    If typActualLine.EndOfDay.Year > 1 AndAlso typActualLine.EndOfDay.Date <> dtETA.Date OrElse typActualLine.ProductID <> drvRow("ProductID") Then
                        dblEOD = typActualLine.SOHQty
                        Dim dblDateID As Integer = typActualLine.EndOfDay.Year * 10000 + typActualLine.EndOfDay.Month * 100 + typActualLine.EndOfDay.Day
                        ' Lines sharing a date are appended to that date's list in arrival order,
                        ' and CollectStockForecastResults scans them in that order.
                        If typCache.DateLines.Keys.Contains(typActualLine.EndOfDay) Then
                            typActualLines = typCache.DateLines(typActualLine.EndOfDay)
                            typActualLines.Add(typActualLine)
                        Else
                            typActualLines = New List(Of cls_StockForecastWarningCacheLine)
                            typActualLines.Add(typActualLine)
                            typCache.DateLines.Add(typActualLine.EndOfDay, typActualLines)
                        End If
                        typActualLine = New cls_StockForecastWarningCacheLine
                        typActualLine.ProductID = drvRow("ProductID")
                        typActualLine.EndOfDay = dtETA.Date
                        typActualLine._ProductCode = drvRow("ProductCode")
                        typActualLine._ProductDesc = drvRow("ProductDesc")
                        typActualLine.SOHQty = dblEOD 'Repeat the last EOD doc in the new day to see reset the actual value next time
                    End If
                    typActualLine.EndOfDay = dtETA.Date
                    ' Example: a balance of 10 with StockIn 5, StockOut -8 and WIPQty 0 becomes 7.
                    typActualLine.SOHQty += CDec(drvRow("StockIn")) + drvRow("StockOut") + drvRow("WIPQty")
                    Select Case typDocumentType
                        Case eForecastDocumentType.Initial
                        Case eForecastDocumentType.Closing
                            ' A Closing row files the balance under dtActualEOD, which holds the
                            ' preceding row's ETA, not its own.
                            typActualLine.EndOfDay = dtActualEOD
                            Dim dblDateID As Integer = typActualLine.EndOfDay.Year * 10000 + typActualLine.EndOfDay.Month * 100 + typActualLine.EndOfDay.Day
                            If typCache.DateLines.Keys.Contains(typActualLine.EndOfDay) Then
                                typActualLines = typCache.DateLines(typActualLine.EndOfDay)
                                typActualLines.Add(typActualLine)
                            Else
                                typActualLines = New List(Of cls_StockForecastWarningCacheLine)
                                typActualLines.Add(typActualLine)
                                typCache.DateLines.Add(typActualLine.EndOfDay, typActualLines)
                            End If
                            Dim typStoredLine As cls_StockForecastWarningCacheLine = typActualLine
                            ' The filed line is replaced by a copy so later rows keep accumulating
                            ' without altering the stored figure.
                            typActualLine = New cls_StockForecastWarningCacheLine With {.ID = typStoredLine.ID, .ProductID = typStoredLine.ProductID, .EndOfDay = typStoredLine.EndOfDay, .SOHQty = typStoredLine.SOHQty, ._ProductCode = typStoredLine._ProductCode, ._ProductDesc = typStoredLine._ProductDesc}
                    End Select
                    ' A missing ETA or one at or before 1900 leaves the previous date in place.
                    If dtETA.Date > CDate("1/1/1900") Then dtActualEOD = dtETA.Date 'Sync the last date

                End If
            Next
            ' Because the entry is added only after the loop, an exception midway leaves the
            ' product uncached, and the next check reports it absent.
            _typProductFWC.Add(lProductID, typCache)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Search the Product inside the Controller
    ''' </summary>
    ''' <param name="lProductID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SearchForStockForecastWarning(ByVal lProductID As Long, ByVal dtOnDate As Date, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolSearchStockForecast As Boolean = False
        Try

            If _typProductFWC Is Nothing Then
                Return False
            End If
            If _typProductFWC.Keys.Contains(lProductID) Then
                Dim typCache As cls_StockForecastWarningCache = _typProductFWC(lProductID)
                If typCache Is Nothing Then
                    Return False
                End If
                ' Expiry is checked on read: with a 24-hour interval, an entry built 25 hours ago
                ' is removed and reported absent, which prompts a rebuild.
                If Now.Subtract(typCache.LastCaptureActualData).TotalHours >= _lRefreshDataHours Then
                    Me.RemoveFromCache(lProductID, typConnection)
                    Return False
                End If

                If typCache.DateLines Is Nothing OrElse typCache.DateLines.Count = 0 Then
                    Return True
                End If
                Return True
            End If


            bolSearchStockForecast = False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolSearchStockForecast
    End Function
    ''' <summary>
    ''' Collect the last available amount on the cache 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CollectStockForecastResults(ByVal lProductID As Long, ByVal dtOnDate As Date, ByVal typConnection As clsConnectionVars) As List(Of cls_StockForecastWarningCacheLine)
        Dim lsoResults As New List(Of cls_StockForecastWarningCacheLine)
        Try
            If _typProductFWC Is Nothing Then Return lsoResults

            Dim lstProductsDone As New List(Of Long)
            ' The product must already be cached, since an unknown ID throws KeyNotFoundException,
            ' which the handler reports before an empty list is returned. Dates after dtOnDate are
            ' dropped and the rest are walked newest first; Key.Date covers keys that kept a time
            ' of day.
            For Each date_and_lines In _typProductFWC(lProductID).DateLines.Where(Function(x) x.Key.Date <= dtOnDate).OrderByDescending(Function(x) x.Key)
                For Each typLine In date_and_lines.Value
                    'Return only the first in descending order 
                    Dim SOHQty As Decimal = typLine.SOHQty
                    SOHQty = Decimal.Round(SOHQty, 3)
                    ' Only the first line seen per product counts, and it is returned only when
                    ' its stock, rounded to three decimals, is zero or less. Example: lines at 1
                    ' Mar with 5 and 3 Mar with -2 and a dtOnDate of 4 Mar return the 3 Mar line;
                    ' with a dtOnDate of 2 Mar the 5 is positive, so the list stays empty.
                    If Not lstProductsDone.Contains(typLine.ProductID) And SOHQty > 0 Then
                        lstProductsDone.Add(typLine.ProductID)
                    ElseIf Not lstProductsDone.Contains(typLine.ProductID) And SOHQty <= 0 Then
                        lstProductsDone.Add(typLine.ProductID)
                        lsoResults.Add(typLine)
                    End If
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lsoResults
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Guards Dispose so the dictionary is cleared once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only an explicit Dispose call clears the cached timelines.
                _typProductFWC.Clear()
            End If

        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
