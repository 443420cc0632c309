''' <summary>
''' Builds and runs one T-SQL batch that totals shipped quantity and line extension value for one
''' product and principal, over either a GL period or a GL year. GetProductSalesToDate gets the
''' batch text from GetSQL_ProductSalesToDate, runs it through the connection's connector, and
''' copies the two sums from the first row into a new cls_ProductSales. The batch counts only sales
''' orders in the invoiced financial status that also have a matching invoice header. That header
''' must be of the sales-order run type and must not be cancelled. Failures at either step go to the
''' connection's error handler instead of being thrown.
''' </summary>
Public Class clsProductSales
#Region " Variables "
    '--- Financial Status ---'
    Private Shared _typFinancialStatus As clsSalesOrderFinancialStatusVariables
#End Region

#Region " Sales To Date"
    ''' <summary>
    ''' The batch first declares and sets each input as a variable, and a SELECT grouped by product
    ''' then reads those variables. Numeric inputs, the current language ID and the GL period's IDs
    ''' are concatenated straight into the text.
    ''' </summary>
    Private Shared Function GetSQL_ProductSalesToDate(ByVal lProductID As Long _
                                                    , ByVal lPrincipalID As Long _
                                                    , ByVal lWarehouseID As Long _
                                                    , ByVal typGLPeriod As cls_FMS_GL_Calendar _
                                                    , ByVal eType As EnumProductSalesToDateType _
                                                    , ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            If _typFinancialStatus Is Nothing Then _typFinancialStatus = New clsSalesOrderFinancialStatusVariables(typConnection)

            sSQL &= " DECLARE @YTD			AS BIGINT"
            sSQL &= " DECLARE @LangID 		AS BIGINT"
            sSQL &= " DECLARE @PrincipalID 	AS BIGINT"
            sSQL &= " DECLARE @ProductID	AS BIGINT"
            sSQL &= " DECLARE @WarehouseID	AS BIGINT"
            sSQL &= " DECLARE @SalesOrderRunType AS BIGINT"
            sSQL &= " DECLARE @CancelInvStatusID AS BIGINT"
            sSQL &= " DECLARE @GLYearID		AS BIGINT"
            sSQL &= " DECLARE @GLPeriodID	AS BIGINT"
            sSQL &= " DECLARE @FinancialStatusID_Invoiced			    AS BIGINT"
            If eType = EnumProductSalesToDateType.MonthToDate Then
                sSQL &= " SET @YTD = 0"
            Else
                sSQL &= " SET @YTD = 1"
            End If
            sSQL &= " SET @ProductID	= " & lProductID
            sSQL &= " SET @PrincipalID	= " & lPrincipalID
            sSQL &= " SET @WarehouseID 	= " & lWarehouseID
            sSQL &= " SET @LangID 		= " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL &= " SET @GLPeriodID   = " & typGLPeriod.ID
            sSQL &= " SET @GLYearID	    = " & typGLPeriod.YearID
            sSQL &= " SET @FinancialStatusID_Invoiced = " & clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.Invoiced, typConnection)
            ' Invoice Type = Sales Orders and Invoice Status != CANCELLED --'
            sSQL &= " SET @SalesOrderRunType = (SELECT ID FROM Param WHERE Param = 'INVOICE_RUN_TYPE' AND NumField1 = " & 7 & ") "
            sSQL &= " SET @CancelInvStatusID = (SELECT ID FROM Param WHERE Param = 'INVOICE_STATUS' AND NumField1 = " & 3 & ") "

            sSQL &= " SELECT "
            sSQL &= "   SOL.ProductID "
            sSQL &= " , SUM(SOL.SOHQtyShipped) AS [TotalSalesQty] "
            sSQL &= " , SUM(SOL.LineExtension) AS [TotalSalesPrice] "
            sSQL &= " FROM "
            sSQL &= " [SalesOrder] SO "
            sSQL &= " LEFT JOIN [SalesOrderLine] SOL ON SO.ID = SOL.SalesOrderID "
            sSQL &= " LEFT JOIN [Product] P ON SOL.ProductID = P.ID "
            sSQL &= " LEFT JOIN [Product_ML] P_ML ON (P.ID = P_ML.ProductID AND P_ML.LanguageID = @LangID) "
            ' NumField1 ties an invoice header to its sales order. The run-type test and the
            ' not-cancelled test sit in the ON clause, so a header that fails them leaves NULL
            ' columns rather than removing the order at this point.
            sSQL &= " LEFT JOIN [FMS_InvoiceHeader] ON ([FMS_InvoiceHeader].NumField1 = SO.ID "
            sSQL &= " AND FMS_InvoiceHeader.Numfield10 = @SalesOrderRunType AND FMS_InvoiceHeader.StatusID <> @CancelInvStatusID) "
            ' Only the year-to-date form needs the calendar table, which maps the invoice's GL
            ' period to its year.
            If eType = EnumProductSalesToDateType.YearToDate Then
                sSQL &= " LEFT JOIN [FMS_GL_Calendar] ON [FMS_GL_Calendar].[ID] = FMS_InvoiceHeader.GLPeriodID "
            End If
            sSQL &= " WHERE "
            sSQL &= " PrincipalID = @PrincipalID "
            ' A warehouse ID of 0 or below leaves this filter out, so sales across all warehouses
            ' are summed.
            If lWarehouseID > 0 Then sSQL &= " AND SO.[WarehouseID] = @WarehouseID "
            sSQL &= " AND SOL.[ProductID] = @ProductID "
            ' These tests read columns from the left-joined invoice header or calendar, so an
            ' order with no qualifying invoice has NULLs there and drops out. For example,
            ' YearToDate with a period whose year ID is 2 keeps orders invoiced in any period of
            ' that year. Any other type keeps only the exact GLPeriodID.
            If eType = EnumProductSalesToDateType.YearToDate Then
                sSQL &= " AND FMS_GL_Calendar.YearID = @GLYearID"
            Else
                sSQL &= " AND FMS_InvoiceHeader.GLPeriodID = @GLPeriodID "
            End If
            sSQL &= " AND SO.[FinancialStatusID] = @FinancialStatusID_Invoiced "
            sSQL &= " GROUP BY SOL.ProductID "

        Catch ex As Exception
            ' If an exception occurs, the text becomes a LogCriticalError call naming this method,
            ' so the caller still receives something to execute.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Always returns an instance. When the query finds no rows, reports an error or throws, the
    ''' totals keep the values set when the object was constructed.
    ''' </summary>
    Public Shared Function GetProductSalesToDate(ByVal lProductID As Long _
                                                    , ByVal lPrincipalID As Long _
                                                    , ByVal lWarehouseID As Long _
                                                    , ByVal typGLPeriod As cls_FMS_GL_Calendar _
                                                    , ByVal eType As EnumProductSalesToDateType _
                                                    , ByVal typConnection As clsConnectionVars) As cls_ProductSales
        Dim typProductSales As New cls_ProductSales

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ProductSalesToDate(lProductID, lPrincipalID, lWarehouseID, typGLPeriod, eType, typConnection)

            Dim typDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataset)

                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is read, because filtering one product and grouping by
                    ' product yields at most one row.
                    With typDataset.Tables(0)
                        ' The invariant culture gives a period as the decimal separator, which Val
                        ' expects, and a NULL sum becomes an empty string that Val reads as 0. For
                        ' example, 12.5 becomes "12.5" and parses as 12.5, whereas "12,5" would
                        ' make Val stop at 12.
                        typProductSales.TotalSalesQty = Val(Convert.ToString(.Rows(0)("TotalSalesQty"), Globalization.CultureInfo.InvariantCulture))
                        typProductSales.TotalSalesPrice = Val(Convert.ToString(.Rows(0)("TotalSalesPrice"), Globalization.CultureInfo.InvariantCulture))

                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typProductSales
    End Function

#End Region

End Class
