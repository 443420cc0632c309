' Reads, writes and unwinds the batch and bin allocation rows that sit under sales order lines,
' mostly by building SQL text that callers run themselves. GetSQL_SalesOrderBatchDetail is the one
' SELECT behind both GetSalesOrderBatchDetails overloads. The per-line overload turns each row
' into an object through Populate_SalesOrderBatchDetail. The per-order overload returns a DataSet
' whose AvailQty column is recalculated and converted to each line's unit of measure. The insert,
' update, delete, rollback and reservation builders return strings, and on failure they return an
' EXEC LogCriticalError call naming the method; only SaveSalesOrderBatchDetais runs SQL itself,
' one insert at a time.
Option Strict Off
Option Explicit On

Imports ICS_Security.clsGlobalFunctions
Imports System.Runtime.InteropServices
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters.clsParamVar
Imports ManageParameters

''' <summary>
''' Holds only shared members. Every method takes the clsConnectionVars bundle for its database
''' connector and error handler, so no state is kept between calls.
''' </summary>
Public Class clsSalesOrderBatchDetail


#Region "Populate SalesOrderBatchDetail"

    ''' <summary>
    ''' Copies one row of a view built from GetSQL_SalesOrderBatchDetail into a new
    ''' cls_SalesOrderBatchDetail; lRow picks the row and defaults to the first. The view must carry
    ''' every column read here, including BinLocationID, GradeCode and the Orig* aliases, which that
    ''' SELECT supplies. If any read fails, the error is reported and the partly filled object is
    ''' still returned, with fields set up to the failing column and defaults after it.
    ''' </summary>
    Public Shared Function Populate_SalesOrderBatchDetail(ByVal dtvView As DataView, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderBatchDetail
        Dim typTemp As New cls_SalesOrderBatchDetail
        Dim dtvRow As DataRowView
        Try
            ' An lRow at or beyond the view's count throws here and lands in the catch, so the
            ' returned object holds only default values.
            dtvRow = dtvView.Item(lRow)

            ' These columns are assigned directly, so a DBNull in any of them throws and stops
            ' population at that field; only the two dates below are guarded.
            typTemp.ID = dtvRow("ID")
            typTemp.SalesOrderID = dtvRow("SalesOrderID")
            typTemp.SalesOrderLineID = dtvRow("SalesOrderLineID")
            typTemp.ProductID = dtvRow("ProductID")
            typTemp.SerialBatchID = dtvRow("SerialBatchID")
            ' ToString turns a null SerialBatch into an empty string instead of throwing.
            typTemp.SerialBatch = dtvRow("SerialBatch").ToString()
            typTemp.QtyOrdered = dtvRow("QtyOrdered")
            typTemp.QtyShipped = dtvRow("QtyShipped")
            ' A null UseByDate leaves the property at its default instead of failing the whole
            ' row; MfgDate below is handled the same way.
            If Not (IsDBNull(dtvRow("UseByDate"))) Then typTemp.UseByDate = dtvRow("UseByDate")
            typTemp.GradeID = dtvRow("GradeID")
            If Not (IsDBNull(dtvRow("MfgDate"))) Then typTemp.MfgDate = dtvRow("MfgDate")
            typTemp.ProdWHBatchBinID = dtvRow("ProdWHBatchBinID")
            typTemp.SOHQtyOrdered = dtvRow("SOHQtyOrdered")
            typTemp.SOHQtyShipped = dtvRow("SOHQtyShipped")
            typTemp.PackageID = dtvRow("PackageID")
            typTemp.QtyPicked = dtvRow("QtyPicked")
            ' The stored integer is cast to YesNoType; the insert and update builders write it
            ' back with CInt.
            typTemp.PickedFlag = CType(dtvRow("PickedFlag"), YesNoType)
            typTemp.ScannedFlag = CType(dtvRow("ScannedFlag"), YesNoType)

            ' Columns that come only from the SELECT's joins or aliases go into the underscore
            ' fields. Val of the string form turns a null from an unmatched LEFT JOIN into 0
            ' instead of raising an error, e.g. a row with no bin gives _BinLocationID = 0.
            typTemp._BinLocationID = Val(dtvRow("BinLocationID").ToString)
            typTemp._OrigProdWHBatchBinID = Val(dtvRow("OrigProdWHBatchBinID").ToString)
            typTemp._OrigPackageID = Val(dtvRow("OrigPackageID").ToString)
            ' The original shipped stock-on-hand quantity is parsed through GetValue with 6 as its
            ' second argument; the DataSet overload reads the same OrigSOHQtyShipped column when
            ' it rebuilds available quantity.
            typTemp._OrigSOHQtyShipped = gcmlFunction.GetValue(dtvRow("OrigSOHQtyShipped").ToString, 6)
            typTemp._GradeCode = dtvRow("GradeCode").ToString

            dtvRow = Nothing
        Catch ex As Exception
            ' Errors are reported as critical through the connection's handler and are not
            ' rethrown, so the caller always gets an object back.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTemp
    End Function

#End Region

#Region "Manage SalesOrderBatchDetail"

    ''' <summary>
    ''' Builds an INSERT for every stored column except ID, which the table assigns;
    ''' SaveSalesOrderBatchDetais reads it back afterwards from the connector's Identity. Numeric
    ''' properties are concatenated directly, text and dates go through the connector's Str2SQL and
    ''' Date2SQL helpers, and the two flags are written as their integer values. The column list and
    ''' the VALUES list are matched by position, so a new field must go in at the same place in
    ''' both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderBatchDetail(ByVal typSalesOrderBatchDetail As cls_SalesOrderBatchDetail, typConnection As clsConnectionVars) As String
        GetSQL_Insert_SalesOrderBatchDetail = ""
        Try
            With typSalesOrderBatchDetail
                GetSQL_Insert_SalesOrderBatchDetail = " INSERT INTO [SalesOrderBatchDetail] "
                GetSQL_Insert_SalesOrderBatchDetail &= " ( "
                GetSQL_Insert_SalesOrderBatchDetail &= "  [SalesOrderID] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [SalesOrderLineID] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [ProductID] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [SerialBatchID] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [SerialBatch] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [QtyOrdered] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [QtyShipped] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [UseByDate] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [GradeID] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [MfgDate] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [ProdWHBatchBinID] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [SOHQtyOrdered] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [SOHQtyShipped] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [PackageID] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [QtyPicked] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [PickedFlag] "
                GetSQL_Insert_SalesOrderBatchDetail &= ", [ScannedFlag] "
                GetSQL_Insert_SalesOrderBatchDetail &= " ) "
                GetSQL_Insert_SalesOrderBatchDetail &= " VALUES "
                GetSQL_Insert_SalesOrderBatchDetail &= " ( "
                GetSQL_Insert_SalesOrderBatchDetail &= "  " & .SalesOrderID
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .SalesOrderLineID
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .ProductID
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .SerialBatchID
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .QtyOrdered
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .QtyShipped
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .GradeID
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .ProdWHBatchBinID
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .SOHQtyOrdered
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .SOHQtyShipped
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .PackageID
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & .QtyPicked
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & CInt(.PickedFlag)
                GetSQL_Insert_SalesOrderBatchDetail &= ", " & CInt(.ScannedFlag)
                GetSQL_Insert_SalesOrderBatchDetail &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives an EXEC LogCriticalError statement carrying this
            ' method's name instead of a partial INSERT, so running the returned text logs the
            ' failure rather than sending broken SQL.
            GetSQL_Insert_SalesOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every stored column from the object and targets only the row
    ''' whose ID matches, so the object must carry the ID loaded by Populate_SalesOrderBatchDetail
    ''' or set by SaveSalesOrderBatchDetais.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderBatchDetail(ByVal typSalesOrderBatchDetail As cls_SalesOrderBatchDetail, typConnection As clsConnectionVars) As String
        GetSQL_Update_SalesOrderBatchDetail = ""
        Try
            With typSalesOrderBatchDetail
                GetSQL_Update_SalesOrderBatchDetail = " UPDATE [SalesOrderBatchDetail] "
                GetSQL_Update_SalesOrderBatchDetail &= " SET "
                ' Fields follow the same order as the INSERT builder, which keeps the two easy to
                ' compare; in an UPDATE the order has no effect on the result.
                GetSQL_Update_SalesOrderBatchDetail &= "  [SalesOrderID] = " & .SalesOrderID
                GetSQL_Update_SalesOrderBatchDetail &= ", [SalesOrderLineID] = " & .SalesOrderLineID
                GetSQL_Update_SalesOrderBatchDetail &= ", [ProductID] = " & .ProductID
                GetSQL_Update_SalesOrderBatchDetail &= ", [SerialBatchID] = " & .SerialBatchID
                GetSQL_Update_SalesOrderBatchDetail &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Update_SalesOrderBatchDetail &= ", [QtyOrdered] = " & .QtyOrdered
                GetSQL_Update_SalesOrderBatchDetail &= ", [QtyShipped] = " & .QtyShipped
                GetSQL_Update_SalesOrderBatchDetail &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_SalesOrderBatchDetail &= ", [GradeID] = " & .GradeID
                GetSQL_Update_SalesOrderBatchDetail &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_SalesOrderBatchDetail &= ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID
                GetSQL_Update_SalesOrderBatchDetail &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                GetSQL_Update_SalesOrderBatchDetail &= ", [SOHQtyShipped] = " & .SOHQtyShipped
                GetSQL_Update_SalesOrderBatchDetail &= ", [PackageID] = " & .PackageID
                GetSQL_Update_SalesOrderBatchDetail &= ", [QtyPicked] = " & .QtyPicked
                GetSQL_Update_SalesOrderBatchDetail &= ", [PickedFlag] = " & CInt(.PickedFlag)
                GetSQL_Update_SalesOrderBatchDetail &= ", [ScannedFlag] = " & CInt(.ScannedFlag)
                ' The WHERE clause is assembled in pieces, and the numeric ID is appended without
                ' quotes.
                GetSQL_Update_SalesOrderBatchDetail &= " WHERE "
                GetSQL_Update_SalesOrderBatchDetail &= " [ID] "
                GetSQL_Update_SalesOrderBatchDetail &= " = "
                GetSQL_Update_SalesOrderBatchDetail &= .ID
            End With
        Catch ex As Exception
            ' As with the insert builder, a failure swaps the text for a logging call rather than
            ' returning a half-built UPDATE.
            GetSQL_Update_SalesOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE of a single row by its ID; ID is the only property read from the object.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderBatchDetail(ByVal typSalesOrderBatchDetail As cls_SalesOrderBatchDetail, typConnection As clsConnectionVars) As String
        GetSQL_Delete_SalesOrderBatchDetail = ""
        Try
            GetSQL_Delete_SalesOrderBatchDetail = " DELETE [SalesOrderBatchDetail] "
            GetSQL_Delete_SalesOrderBatchDetail &= " WHERE "
            GetSQL_Delete_SalesOrderBatchDetail &= " [ID] = " & typSalesOrderBatchDetail.ID

        Catch ex As Exception
            ' Replaces the DELETE with the logging call so a failed build never removes rows.
            GetSQL_Delete_SalesOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SalesOrderBatchDetail SQL"

    ''' <summary>
    ''' Builds the shared SELECT for batch detail rows, joined to product, grade, bin, batch,
    ''' package and sales order line data. sCondition is appended verbatim after the joins, so
    ''' callers pass a complete WHERE clause with its leading keyword. bCalculateShelfLife switches
    ''' ShelfLifeRemainingPerc between a real calculation and a constant 0, and dteDespatchDate is
    ''' the date that calculation measures from.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderBatchDetail(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bCalculateShelfLife As Boolean = False,
                                                        Optional dteDespatchDate As Date = Nothing) As String
        GetSQL_SalesOrderBatchDetail = ""
        Try
            ' An unset Date has year 1, so a missing despatch date is replaced by today; e.g.
            ' passing Nothing measures shelf life from today's date.
            If dteDespatchDate.Year > 1 Then
                dteDespatchDate = dteDespatchDate
            Else
                dteDespatchDate = Today
            End If

            ' Columns are read by name in Populate_SalesOrderBatchDetail and in the DataSet
            ' overload, so renaming an alias here means changing those readers too.
            GetSQL_SalesOrderBatchDetail = " SELECT "
            GetSQL_SalesOrderBatchDetail &= "  [SalesOrderBatchDetail].[ID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SalesOrderID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SalesOrderLineID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[ProductID] "
            GetSQL_SalesOrderBatchDetail &= ", [Product].[Code] AS [ProductCode] "
            GetSQL_SalesOrderBatchDetail &= ", [Product].[LongDescription] AS [ProductDesc] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SerialBatchID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SerialBatch] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[QtyOrdered] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[QtyShipped] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[UseByDate] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[GradeID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[MfgDate] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[ProdWHBatchBinID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SOHQtyOrdered] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SOHQtyShipped] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesorderBatchDetail].[PackageID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesorderBatchDetail].[QtyPicked] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesorderBatchDetail].[PickedFlag] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesorderBatchDetail].[ScannedFlag] "
            ' OrigSOHQuantity is the larger of the shipped and ordered stock-on-hand quantities,
            ' e.g. ordered 10 and shipped 12 gives 12. The batch mode of the DataSet overload adds
            ' it back to the available quantity.
            GetSQL_SalesOrderBatchDetail &= ", CASE WHEN [SalesOrderBatchDetail].[SOHQtyShipped] > [SalesOrderBatchDetail].[SOHQtyOrdered] THEN" & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "       [SalesOrderBatchDetail].[SOHQtyShipped] " & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "  ELSE " & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "       [SalesOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "  END AS OrigSOHQuantity " & vbNewLine
            ' The Orig* columns repeat stored values under separate names, so the returned table
            ' keeps a copy of each that stays as loaded even if the plain columns are edited;
            ' Populate_SalesOrderBatchDetail reads OrigProdWHBatchBinID, OrigPackageID and
            ' OrigSOHQtyShipped.
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SerialBatch] AS [OrigSerialBatch] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[ProdWHBatchBinID] AS [OrigProdWHBatchBinID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[PackageID] AS [OrigPackageID] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SOHQtyOrdered] AS [OrigSOHQtyOrdered] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SOHQtyShipped] AS [OrigSOHQtyShipped] "
            GetSQL_SalesOrderBatchDetail &= ", [SalesOrderBatchDetail].[SerialBatchID] AS [OrigSerialBatchID] "

            'Multilingual fields
            GetSQL_SalesOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            GetSQL_SalesOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
            ' GradeCode and OrigGradeCode come from the same grade source. Each of these pieces
            ' names the GradeParam, GradeParam_ML, WMS_BinLocation and WMS_BinLocation_ML aliases
            ' that the joins below define, so those alias names must stay in step.
            GetSQL_SalesOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode")
            GetSQL_SalesOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "OrigGradeCode")
            GetSQL_SalesOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "GradeParam", "GradeParam_ML", "GradeDesc")

            ' BinLocationID comes through the bin join and is null when the row has no bin, which
            ' Populate_SalesOrderBatchDetail turns into 0.
            GetSQL_SalesOrderBatchDetail &= ", [WMS_BinLocation].[ID] AS [BinLocationID] "
            ' AvailQty is the bin's stock on hand minus reserved when the row points at a bin,
            ' otherwise the batch's stock on hand minus committed; e.g. a bin with 50 on hand and
            ' 20 reserved gives 30. The DataSet overload adds the order's own row quantities back
            ' onto this figure.
            GetSQL_SalesOrderBatchDetail &= ", CASE WHEN SalesOrderBatchDetail.ProdWHBatchBinID > 0 THEN " & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "       [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] "
            GetSQL_SalesOrderBatchDetail &= "  ELSE " & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "       [WMS_ProdWHBatch].[SOHQty] - [WMS_ProdWHBatch].[CommittedQty] "
            GetSQL_SalesOrderBatchDetail &= "  END AS [AvailQty] "
            ' ProductUOMID from the sales order line lets the DataSet overload convert quantities
            ' into each line's unit of measure.
            GetSQL_SalesOrderBatchDetail &= "  , SalesOrderLine.ProductUOMID "
            ' ReservedQty is reported only for rows with a bin; rows tied only to a batch show 0.
            GetSQL_SalesOrderBatchDetail &= ", CASE WHEN SalesOrderBatchDetail.ProdWHBatchBinID > 0 THEN " & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "       [WMS_ProdWHBatchBin].[ReservedQty] "
            GetSQL_SalesOrderBatchDetail &= "  ELSE " & vbNewLine
            GetSQL_SalesOrderBatchDetail &= "       0 "
            GetSQL_SalesOrderBatchDetail &= "  END AS [ReservedQty] "
            GetSQL_SalesOrderBatchDetail &= " , [WMS_ProdWHBatchBin].[LastReceiptDate] "
            ' A missing package or pallet number comes back as an empty string rather than null.
            GetSQL_SalesOrderBatchDetail &= " , CASE WHEN WMS_Package.PalletNo IS NULL THEN '' ELSE WMS_Package.PalletNo END AS [PalletNo] "

            If bCalculateShelfLife Then
                ' The percentage applies only when the product has a shelf-life interval and
                ' interval ID set and the bin has a use-by date; every other row gets 0. It is the
                ' days from the despatch date to use-by, divided by dbo.GetProductShelfLifeDays
                ' for the line's product, times 100, rounded and cast to Int. For example, 30 days
                ' left on a 120-day shelf life gives 25, and a use-by date already past gives a
                ' negative figure.
                GetSQL_SalesOrderBatchDetail &= ", CASE WHEN Product.ShelfLifeInterval > 0 AND Product.ShelfLifeIntervalID > 0 AND WMS_ProdWHBatchBin.UseByDate IS NOT NULL THEN " & vbNewLine
                ' The despatch date is written as a literal through Date2SQL, so its value is
                ' fixed when the SQL is built, not when it runs.
                GetSQL_SalesOrderBatchDetail &= "       CAST(ROUND((DATEDIFF(dd, " & typConnection.dbcConnector.Date2SQL(dteDespatchDate) & ", WMS_ProdWHBatchBin.UseByDate) "
                GetSQL_SalesOrderBatchDetail &= " / CAST(dbo.GetProductShelfLifeDays(SalesOrderLine.ProductID) as Decimal(18,6))) * 100  ,0) AS Int) " & vbNewLine
                GetSQL_SalesOrderBatchDetail &= "ELSE " & vbNewLine
                GetSQL_SalesOrderBatchDetail &= "       CAST(0 AS Int) " & vbNewLine
                GetSQL_SalesOrderBatchDetail &= "END AS ShelfLifeRemainingPerc" & vbNewLine
            Else
                ' The column is still produced when the calculation is off, so the result has the
                ' same shape either way.
                GetSQL_SalesOrderBatchDetail &= ", CAST (0 AS Int) AS ShelfLifeRemainingPerc " & vbNewLine
            End If

            ' Every join is a LEFT join, so detail rows still appear without a matching line,
            ' grade, product, bin, batch or package; the joined columns then come back null.
            GetSQL_SalesOrderBatchDetail &= " FROM [SalesOrderBatchDetail] "
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN SalesOrderLine ON SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID "
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [SalesOrderBatchDetail].[GradeID] "
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN [Param_ML] AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = "
            ' The multilingual joins filter on the handler's current language ID, so only that
            ' language's text is joined.
            GetSQL_SalesOrderBatchDetail &= " [GradeParam].[ID] AND [GradeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN [Product] ON [Product].[ID] = [SalesOrderBatchDetail].[ProductID] "
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [SalesOrderBatchDetail].[ProdWHBatchBinID] "
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] "
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = "
            GetSQL_SalesOrderBatchDetail &= " [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN WMS_ProdWHBatch ON WMS_ProdWHBatch.ID = SalesOrderBatchDetail.SerialBatchID "
            GetSQL_SalesOrderBatchDetail &= " LEFT JOIN WMS_Package ON SalesOrderBatchDetail.PackageID = WMS_Package.ID "
            ' sCondition is appended with no separator, so it must begin with its own space, as
            ' the callers in this class do.
            GetSQL_SalesOrderBatchDetail &= sCondition

        Catch ex As Exception
            GetSQL_SalesOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that releases one sales order's committed quantities on WMS_ProdWHBatch.
    ''' The inner query totals the order's detail rows per batch, and the outer update subtracts
    ''' each total from that batch's CommittedQty.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitments(ByVal lSalesOrderID As Long, typConnection As clsConnectionVars) As String
        GetSQL_RollbackCommitments = ""
        Try
            GetSQL_RollbackCommitments &= "  UPDATE "
            GetSQL_RollbackCommitments &= " [WMS_ProdWHBatch] " & vbNewLine
            GetSQL_RollbackCommitments &= " SET " & vbNewLine
            GetSQL_RollbackCommitments &= " [CommittedQty] = [CommittedQty] - [SalesOrderBatchDetail].[SOHQuantity] " & vbNewLine
            GetSQL_RollbackCommitments &= " FROM " & vbNewLine
            GetSQL_RollbackCommitments &= "  ( " & vbNewLine
            GetSQL_RollbackCommitments &= "       [WMS_ProdWHBatch] " & vbNewLine
            GetSQL_RollbackCommitments &= "   	INNER JOIN " & vbNewLine
            GetSQL_RollbackCommitments &= "        ( SELECT " & vbNewLine
            ' The larger of shipped and ordered is taken for each row before summing; e.g. rows
            ' (ordered 10, shipped 12) and (ordered 5, shipped 0) on one batch give 12 + 5 = 17.
            GetSQL_RollbackCommitments &= "            Sum(CASE WHEN [SalesOrderBatchDetail].[SOHQtyShipped] > [SalesOrderBatchDetail].[SOHQtyOrdered] THEN" & vbNewLine
            GetSQL_RollbackCommitments &= "               [SalesOrderBatchDetail].[SOHQtyShipped] " & vbNewLine
            GetSQL_RollbackCommitments &= "            ELSE " & vbNewLine
            GetSQL_RollbackCommitments &= "               [SalesOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine
            GetSQL_RollbackCommitments &= "            END) as SOHQuantity, " & vbNewLine
            ' When the row has a bin, its batch is found by matching product, principal,
            ' serial/batch, grade, use-by date, manufacture date and warehouse against the bin.
            ' Rows without a bin, or whose bin matches no batch, fall back to the stored
            ' SerialBatchID.
            GetSQL_RollbackCommitments &= "            CASE WHEN Batch.ID IS NOT NULL THEN" & vbNewLine
            GetSQL_RollbackCommitments &= "               Batch.ID " & vbNewLine
            GetSQL_RollbackCommitments &= "            ELSE " & vbNewLine
            GetSQL_RollbackCommitments &= "               [SalesOrderBatchDetail].[SerialBatchID] "
            GetSQL_RollbackCommitments &= "            END AS SerialBatchID "
            GetSQL_RollbackCommitments &= "          FROM " & vbNewLine
            GetSQL_RollbackCommitments &= "             [SalesOrderBatchDetail] " & vbNewLine
            GetSQL_RollbackCommitments &= "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = SalesOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
            GetSQL_RollbackCommitments &= "          LEFT JOIN WMS_ProdWHBatch AS Batch ON Batch.ProductID = Bin.ProductID AND Batch.PrincipalID = Bin.PrincipalID " & vbNewLine
            GetSQL_RollbackCommitments &= "          AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID "
            ' Dates count as equal when both are null, because a plain = never matches two nulls.
            GetSQL_RollbackCommitments &= "          AND (Batch.UseByDate = Bin.UseByDate OR (Batch.UseByDate IS NULL AND Bin.UseByDate IS NULL)) "
            GetSQL_RollbackCommitments &= "          AND (Batch.MfgDate = Bin.MfgDate OR (Batch.MfgDate IS NULL AND Bin.MfgDate IS NULL)) "
            GetSQL_RollbackCommitments &= "          AND Batch.WarehouseID = Bin.WarehouseID "
            GetSQL_RollbackCommitments &= " 		   WHERE [SalesOrderBatchDetail].[SalesOrderID] = " & lSalesOrderID & vbNewLine
            ' Grouping uses the same CASE expression as the selected SerialBatchID, so each batch
            ' gets one summed row and is reduced once.
            GetSQL_RollbackCommitments &= " 		   GROUP BY CASE WHEN Batch.ID IS NOT NULL THEN Batch.ID ELSE [SalesOrderBatchDetail].[SerialBatchID] END " & vbNewLine
            GetSQL_RollbackCommitments &= " 	     ) AS [SalesOrderBatchDetail] " & vbNewLine
            GetSQL_RollbackCommitments &= "  	    ON " & vbNewLine
            GetSQL_RollbackCommitments &= "  	    ( " & vbNewLine
            ' The derived table reuses the name SalesOrderBatchDetail, so
            ' [SalesOrderBatchDetail].[SOHQuantity] in the SET refers to the grouped total, not
            ' the base table.
            GetSQL_RollbackCommitments &= "  		   [WMS_ProdWHBatch].[ID] = [SalesOrderBatchDetail].[SerialBatchID]"
            GetSQL_RollbackCommitments &= "       ) " & vbNewLine
            GetSQL_RollbackCommitments &= "  ) " & vbNewLine

        Catch ex As Exception
            GetSQL_RollbackCommitments = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds SQL that releases one sales order's bin reservations and, unless bDoNotDelete is set,
    ''' deletes its detail rows. bWasPicked selects the branch that reduces reservations in the
    ''' dispatch bin lDispatchBinID. Otherwise reservations on each row's own bin are reduced, but
    ''' only when lPrevStatusID is neither of the two physical statuses looked up below. With
    ''' neither branch taken, the result holds only the DELETE, or is empty.
    ''' </summary>
    Public Shared Function GetSQL_RollbackReservations(ByVal lSalesOrderID As Long, ByVal bWasPicked As Boolean, ByVal lDispatchBinID As Long, ByVal bDoNotDelete As Boolean, typConnection As clsConnectionVars,
                                ByVal lPrevStatusID As Long) As String
        GetSQL_RollbackReservations = ""
        Try
            ' Picked stock is matched to the dispatch bin, not to the bin ID stored on the row.
            ' Quantities are grouped by product, grade, serial/batch, use-by date and manufacture
            ' date taken from each row's bin, then matched to the dispatch bin row with the same
            ' attributes.
            If bWasPicked Then
                GetSQL_RollbackReservations &= "UPDATE " & vbNewLine
                GetSQL_RollbackReservations &= "	[WMS_ProdWHBatchBin] " & vbNewLine
                GetSQL_RollbackReservations &= "SET " & vbNewLine
                GetSQL_RollbackReservations &= "	[ReservedQty] = [ReservedQty] - [Lines].[SOHQuantity] " & vbNewLine
                GetSQL_RollbackReservations &= "FROM " & vbNewLine
                GetSQL_RollbackReservations &= " 	WMS_ProdWHBatchBin " & vbNewLine
                GetSQL_RollbackReservations &= "INNER JOIN ( " & vbNewLine
                GetSQL_RollbackReservations &= "	SELECT " & vbNewLine
                ' Only SOHQtyShipped is subtracted here, unlike the commitment rollback, which
                ' takes the larger of shipped and ordered.
                GetSQL_RollbackReservations &= "         Sum([SalesOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity " & vbNewLine
                GetSQL_RollbackReservations &= "		, WMS_ProdWHBatchBin.Serial_Batch AS SerialBatch " & vbNewLine
                GetSQL_RollbackReservations &= "		, WMS_ProdWHBatchBin.ProductID " & vbNewLine
                GetSQL_RollbackReservations &= "		, SalesOrderBatchDetail.GradeID " & vbNewLine
                GetSQL_RollbackReservations &= "       , WMS_ProdWHBatchBin.UseByDate " & vbNewLine
                GetSQL_RollbackReservations &= "       , WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                GetSQL_RollbackReservations &= "	FROM " & vbNewLine
                GetSQL_RollbackReservations &= "		SalesOrderBatchDetail " & vbNewLine
                GetSQL_RollbackReservations &= "		INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
                ' Rows without a bin (ProdWHBatchBinID 0) are left out of the totals.
                GetSQL_RollbackReservations &= "	WHERE SalesOrderBatchDetail.SalesOrderID = " & lSalesOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine
                GetSQL_RollbackReservations &= "	GROUP BY WMS_ProdWHBatchBin.ProductID, SalesOrderBatchDetail.GradeID, WMS_ProdWHBatchBin.Serial_Batch"
                GetSQL_RollbackReservations &= "   , WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate "
                GetSQL_RollbackReservations &= ") AS Lines ON (Lines.ProductID = WMS_ProdWHBatchBin.ProductID AND Lines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch" & vbNewLine
                GetSQL_RollbackReservations &= " AND WMS_ProdWHBatchbin.GradeID = Lines.GradeID AND WMS_ProdWHBatchBin.BinLocationID = " & lDispatchBinID
                GetSQL_RollbackReservations &= " AND (WMS_ProdWHBatchBin.UseByDate = Lines.UseByDate OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND Lines.UseByDate IS NULL)) " & vbNewLine
                GetSQL_RollbackReservations &= " AND (WMS_ProdWHBatchBin.MfgDate = Lines.MfgDate OR (WMS_ProdWHBatchBin.MfgDate IS NULL AND Lines.MfgDate IS NULL)) " & vbNewLine
                GetSQL_RollbackReservations &= ")" & vbNewLine
            ElseIf (lPrevStatusID <> clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 1, ReturnTypes.NumField1, False)) And (lPrevStatusID <> clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 2, ReturnTypes.NumField1, False)) Then
                GetSQL_RollbackReservations &= "           UPDATE " & vbNewLine
                GetSQL_RollbackReservations &= "              [WMS_ProdWHBatchBin] " & vbNewLine
                GetSQL_RollbackReservations &= "           SET " & vbNewLine
                GetSQL_RollbackReservations &= "              [ReservedQty] = [ReservedQty] - [SalesOrderBatchDetail].[SOHQuantity] " & vbNewLine
                GetSQL_RollbackReservations &= "           FROM " & vbNewLine
                GetSQL_RollbackReservations &= "            ( " & vbNewLine
                GetSQL_RollbackReservations &= "               [WMS_ProdWHBatchBin] " & vbNewLine
                GetSQL_RollbackReservations &= "             	INNER JOIN " & vbNewLine
                GetSQL_RollbackReservations &= "                  ( SELECT " & vbNewLine
                ' Shipped quantities are summed per bin and subtracted from that same bin's
                ' ReservedQty; e.g. two rows shipping 4 and 6 from one bin reduce it by 10.
                GetSQL_RollbackReservations &= "                      Sum([SalesOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity, " & vbNewLine
                GetSQL_RollbackReservations &= "                      [SalesOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine
                GetSQL_RollbackReservations &= "                    FROM " & vbNewLine
                GetSQL_RollbackReservations &= "                       [SalesOrderBatchDetail] " & vbNewLine
                GetSQL_RollbackReservations &= "          		     INNER JOIN " & vbNewLine
                GetSQL_RollbackReservations &= "            	        [SalesOrder] " & vbNewLine
                GetSQL_RollbackReservations &= "              	     ON [SalesOrder].[ID] = [SalesOrderBatchDetail].[SalesOrderID] " & vbNewLine
                GetSQL_RollbackReservations &= "             	     WHERE  [SalesOrder].[ID] = " & lSalesOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine
                GetSQL_RollbackReservations &= "             	     GROUP BY [ProdWHBatchBinID] " & vbNewLine
                ' The grouped subquery again takes the base table's name, so the SET clause reads
                ' its total.
                GetSQL_RollbackReservations &= "             	   ) AS SalesOrderBatchDetail " & vbNewLine
                GetSQL_RollbackReservations &= "              	   ON " & vbNewLine
                GetSQL_RollbackReservations &= "              	   ( " & vbNewLine
                GetSQL_RollbackReservations &= "                      [WMS_ProdWHBatchBin].[ID] = [SalesOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine
                GetSQL_RollbackReservations &= "                  ) " & vbNewLine
                GetSQL_RollbackReservations &= "            ) " & vbNewLine
            End If
            ' The DELETE is appended after the UPDATE, so reservations are released while the
            ' detail rows still exist; in the reverse order the UPDATE would find nothing to sum.
            If bDoNotDelete = False Then GetSQL_RollbackReservations &= " DELETE FROM [SalesOrderBatchDetail] WHERE [SalesOrderID] = " & lSalesOrderID & vbNewLine

        Catch ex As Exception
            GetSQL_RollbackReservations = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Loads the detail rows of one sales order line as objects, using the shared SELECT filtered
    ''' on SalesOrderLineID with no shelf-life calculation. A failed query is reported and gives an
    ''' empty list, as does a query with no rows.
    ''' </summary>
    Public Shared Function GetSalesOrderBatchDetails(ByVal lSalesOrderLineID As Long, typConnection As clsConnectionVars) As List(Of cls_SalesOrderBatchDetail)
        GetSalesOrderBatchDetails = New List(Of cls_SalesOrderBatchDetail)
        Try
            Dim lstBatchLog As New List(Of cls_SalesOrderBatchDetail)
            Dim strSQL As String = ""
            Dim intCounter As Integer = 0

            strSQL = GetSQL_SalesOrderBatchDetail(typConnection, " WHERE SalesOrderBatchDetail.SalesOrderLineID = " & lSalesOrderLineID)
            Dim dtvTemp As DataView = typConnection.dbcConnector.GetDataView(strSQL)
            ' A null view or table marks a connector failure, and the connector's stored exception
            ' is passed to the handler.
            If dtvTemp Is Nothing OrElse dtvTemp.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvTemp.Count > 0 Then
                    For intCounter = 0 To dtvTemp.Count - 1
                        lstBatchLog.Add(Populate_SalesOrderBatchDetail(dtvTemp, typConnection, intCounter))
                    Next
                End If
            End If
            ' The list is assigned only after the loop, so an exception mid-way returns the empty
            ' list created at the start rather than the rows read so far.
            GetSalesOrderBatchDetails = lstBatchLog
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the order's detail rows as a DataSet, with the shelf-life percentage when
    ''' bShowShelfLife is set, measured from the order's despatch date. When rows exist, AvailQty on
    ''' each row is replaced by the free quantity of its bin or batch plus what the order's own rows
    ''' hold there, converted into the row's unit of measure.
    ''' </summary>
    Public Shared Function GetSalesOrderBatchDetails(ByVal typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars, Optional ByVal bShowShelfLife As Boolean = False) As DataSet
        Try
            Dim dtsTemp As DataSet
            Dim strSQL As String = ""

            strSQL = GetSQL_SalesOrderBatchDetail(typConnection, " WHERE SalesOrderBatchDetail.SalesOrderID = " & typSalesOrder.ID, bShowShelfLife, typSalesOrder.DespatchDate)
            dtsTemp = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim lProductID As Long
            ' DatasetIsEmpty reports Error, True for no rows, or False for rows present; only the
            ' False case runs the recalculation.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'No data exists
                    gcmlFunction.SetDefault(dtsTemp, "")
                Case TrueFalseErrorType.False
                    ' Two views share one table: dtvWork walks the rows sorted by bin or batch to
                    ' find each new group, while dtvSource is filtered to one group and sorted by
                    ' ProductUOMID so rows with the same unit sit together.
                    Dim dtvSource As New DataView(dtsTemp.Tables(0))
                    dtvSource.Sort = "ProductUOMID"
                    Dim dtvWork As New DataView(dtsTemp.Tables(0))
                    Dim intLastBatchID As Long = 0
                    Dim intRow As Integer
                    Dim dblCurrentQty As Decimal
                    Dim intCounter As Integer
                    Dim dblUpdatedQty As Decimal
                    Dim bIsBatch As Boolean = False
                    ' The first row decides the mode for the whole order: if it has a bin, every
                    ' row is grouped by ProdWHBatchBinID, otherwise by SerialBatchID.
                    If dtvWork(0)("ProdWHBatchBinID") > 0 Then
                        dtvWork.Sort = "ProdWHBatchBinID"
                    Else
                        dtvWork.Sort = "SerialBatchID"
                        bIsBatch = True
                    End If
                    For intRow = 0 To dtvWork.Count - 1
                        Dim drvRow As DataRowView = dtvWork(intRow)
                        Dim lWorkID As Long
                        If bIsBatch = True Then
                            lWorkID = drvRow.Item("SerialBatchID")
                        Else
                            lWorkID = drvRow.Item("ProdWHBatchBinID")
                        End If
                        ' Because dtvWork is sorted on the grouping key, each bin or batch is
                        ' handled once, on its first row. intLastBatchID starts at 0, so a group
                        ' whose key is 0 is never processed.
                        If lWorkID <> intLastBatchID Then
                            intLastBatchID = lWorkID
                            If bIsBatch = True Then
                                dtvSource.RowFilter = "SerialBatchID = " & intLastBatchID
                            Else
                                dtvSource.RowFilter = "ProdWHBatchBinID = " & intLastBatchID
                            End If

                            ' Starts from the free quantity the SELECT returned and adds back this
                            ' group's own allocation: OrigSOHQuantity in batch mode,
                            ' OrigSOHQtyShipped in bin mode. E.g. a bin with 30 free and two rows
                            ' holding 4 and 6 gives 40.
                            dblCurrentQty = gcmlFunction.GetValue(drvRow.Item("AvailQty").ToString, 6)
                            For intCounter = 0 To dtvSource.Count - 1
                                If bIsBatch = True Then
                                    dblCurrentQty += dtvSource.Item(intCounter).Item("OrigSOHQuantity")
                                Else
                                    dblCurrentQty += dtvSource.Item(intCounter).Item("OrigSOHQtyShipped")
                                End If
                            Next
                            lProductID = 0
                            ' The conversion is repeated only when ProductUOMID changes, which the
                            ' sort on dtvSource limits to once per distinct unit. Every row in the
                            ' group gets the whole converted total, not a share of it.
                            For intCounter = 0 To dtvSource.Count - 1
                                'Get the convertion qty for the UOM
                                If lProductID <> dtvSource.Item(intCounter).Item("ProductUOMID") Then
                                    lProductID = dtvSource.Item(intCounter).Item("ProductUOMID")
                                    ' GetFromStockOnHandUOMQty turns the stock-on-hand total into
                                    ' the line's unit of measure.
                                    dblUpdatedQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lProductID, dblCurrentQty, typConnection)
                                End If
                                ' Writing through dtvSource changes the shared table. AvailQty is
                                ' neither a filter nor a sort column, so the order dtvWork is
                                ' walking stays the same.
                                dtvSource.Item(intCounter).Item("AvailQty") = dblUpdatedQty
                            Next
                        End If
                        drvRow = Nothing
                    Next
                    'Commit the data to the dataset
                    dtsTemp.AcceptChanges()
                    ' AcceptChanges runs first, so the rewritten AvailQty values count as
                    ' unchanged data before SetDefault is applied.
                    gcmlFunction.SetDefault(dtsTemp, "")
            End Select
            ' In the Error case the DataSet from the connector is returned as it came back.
            Return dtsTemp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Converts every batch detail line's ordered and shipped quantities into stock-on-hand units
    ''' and builds SQL that increases stock amounts for them. With bWasPicked, each line becomes a
    ''' stock transaction against the dispatch bin in the given warehouse and principal; otherwise
    ''' the quantity is added against the line's own bin. The SOH quantities are written back onto
    ''' the line objects, so the caller can save them afterwards.
    ''' </summary>
    Public Shared Function GetSQL_UpdateReservations(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal bWasPicked As Boolean, ByVal lDispatchBinID As Long,
                                            typConnection As clsConnectionVars) As String
        GetSQL_UpdateReservations = ""
        Try
            Dim typTran As New cls_WMS_StockTransaction
            Dim typUOM As New cls_ProdAltUOM
            If bWasPicked Then
                ' Warehouse and principal are the same for every line, so they are set once here;
                ' the one transaction object is reused and its other fields are overwritten for
                ' each line.
                typTran.WarehouseID = lWarehouseID
                typTran.PrincipalID = lPrincipalID
            End If


            Dim intCounter As Integer
            Dim typTempBinLine As cls_SalesOrderBatchDetail
            Dim dblUnits As Decimal
            Dim lProdWHBatchBinID As Long
            Dim dblFinalQty As Decimal
            Dim intUOMID As Long

            For intCounter = 0 To typSalesOrderLine.BatchDetailLines.Count - 1
                ' The alternate UOM is fetched only when the unit differs from the last one. Since
                ' it is read from the sales order line, not the detail row, this happens at most
                ' once per call. If ProductUOMID is 0, nothing is fetched and the default
                ' cls_ProdAltUOM created above is used.
                If intUOMID <> typSalesOrderLine.ProductUOMID Then
                    intUOMID = typSalesOrderLine.ProductUOMID
                    typUOM = clsProdAltUOM.GetProdAltUOM(intUOMID, typConnection)
                End If
                typTempBinLine = typSalesOrderLine.BatchDetailLines(intCounter)
                lProdWHBatchBinID = typTempBinLine.ProdWHBatchBinID
                dblUnits = New Decimal(typTempBinLine.QtyOrdered)
                ' Stock-on-hand quantity is units times ConversionQty; e.g. 3 ordered in a unit
                ' with a ConversionQty of 12 gives 36.
                dblFinalQty = New Decimal(Convert.ToDouble(dblUnits) * typUOM.ConversionQty)
                typTempBinLine.SOHQtyOrdered = Convert.ToDouble(dblFinalQty)

                ' dblFinalQty now holds the shipped quantity, which is the one both stock SQL
                ' calls below use; the ordered quantity is only stored on the line.
                dblUnits = New Decimal(typTempBinLine.QtyShipped)
                dblFinalQty = New Decimal(Convert.ToDouble(dblUnits) * typUOM.ConversionQty)
                typTempBinLine.SOHQtyShipped = Convert.ToDouble(dblFinalQty)

                If bWasPicked = True Then
                    typTran.ProductID = typTempBinLine.ProductID
                    typTran.Qty = Convert.ToDouble(dblFinalQty)
                    typTran.BinLocationID = lDispatchBinID
                    typTran.GradeID = typTempBinLine.GradeID
                    typTran.Serial_Batch = typTempBinLine.SerialBatch
                    typTran.UseByDate = typTempBinLine.UseByDate
                    typTran.MfgDate = typTempBinLine.MfgDate
                    ' The SQL for all lines is concatenated into one string, with True passed to
                    ' the transaction form of GetSQL_IncreaseAmounts.
                    GetSQL_UpdateReservations &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(typTran, typConnection, True)
                Else
                    ' Passes the shipped quantity and 0 as the two amounts for the row's own bin.
                    GetSQL_UpdateReservations &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(Convert.ToDouble(dblFinalQty), 0, lProdWHBatchBinID, typConnection)
                End If
                typTempBinLine = Nothing
            Next

        Catch ex As Exception
            ' A failure replaces everything built so far, for all lines, with the logging call.
            GetSQL_UpdateReservations = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Inserts each detail row in its own ExecTransaction call and stores the new identity on the
    ''' object. An empty list returns True at once. The first failing insert stops the loop and
    ''' returns False, and the rows inserted before it stay in place with their IDs set.
    ''' </summary>
    Public Shared Function SaveSalesOrderBatchDetais(ByVal typBatchDetails As List(Of cls_SalesOrderBatchDetail), typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim intCounter As Integer
            Dim strSQL As String = ""
            If typBatchDetails.Count = 0 Then
                'nothing to process
                Return True
            End If
            For intCounter = 0 To typBatchDetails.Count - 1
                strSQL = GetSQL_Insert_SalesOrderBatchDetail(typBatchDetails(intCounter), typConnection)
                strSQL &= vbNewLine
                ' Identity is read straight after each insert, before the next one runs, so the ID
                ' written back is taken right after this row's insert.
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If Not bResult Then Exit For

                'Retrieve the new ID for our record
                typBatchDetails(intCounter).ID = typConnection.dbcConnector.Identity
                If Not bResult Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception makes the result False, whatever inserts went through before it.
            bResult = False
        End Try
        Return bResult
    End Function

#End Region

End Class
