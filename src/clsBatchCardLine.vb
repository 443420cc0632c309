''' <summary>
''' Loads, builds and saves the lines of a batch card: each line is a product with standard and
''' actual quantities, and its stock-on-hand (SOH) equivalents. GetSQL_FML_BatchCardLine builds the
''' SELECT, which joins product, unit and language data. GetBatchCardLines runs it for one card, and
''' Populate_FML_BatchCardLine turns one row of the result into a cls_FML_BatchCardLine;
''' PopulateBatchCardLines repeats that for every row into the card's BatchLines array.
''' SaveBatchCardLines writes that array back by deleting all of the card's lines and inserting them
''' again. UpdateQtyCompleted later fills SOHStdQtyCompleted from the parts-used table, and the two
''' Initialise methods build empty in-memory tables for editing screens.
''' </summary>
Public Class clsBatchCardLine
#Region "Populate"
    ''' <summary>
    ''' Copies row lRow of the view into a new line object. A Nothing view or table, or an lRow at
    ''' or beyond the row count, returns a blank object instead of failing. Column names must match
    ''' GetSQL_FML_BatchCardLine or InitialisePartsDataview.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardLine(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCardLine

        Dim typFML_BatchCardLine As New cls_FML_BatchCardLine
        Try
            Dim sWastage As String = ""
            ' With no view or table there is no exception of its own to report, so the connector's
            ' last recorded error is passed to the handler.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' An lRow past the end is not reported; the caller gets a default object. For
                ' example, lRow 5 on a 5-row view skips the whole block.
                If dtvView.Count > lRow Then
                    Dim drv As DataRowView = dtvView.Item(CInt(lRow))
                    ' The CLng, CDbl and CInt casts throw on DBNull. The catch reports the error,
                    ' and the object is returned filled only up to the failing column.
                    typFML_BatchCardLine.ID = CLng(drv("ID"))
                    typFML_BatchCardLine.BatchCardID = CLng(drv("BatchCardID"))
                    typFML_BatchCardLine.ProductID = CLng(drv("ProductID"))
                    typFML_BatchCardLine.StdQuantity = CDbl(drv("StdQuantity"))
                    typFML_BatchCardLine.UOMID = CLng(drv("UOMID"))
                    typFML_BatchCardLine.ActualQuantity = CDbl(drv("ActualQuantity"))
                    typFML_BatchCardLine.Notes = drv("Notes").ToString
                    typFML_BatchCardLine.SOHActualQty = CDbl(drv("SOHActualQty"))
                    typFML_BatchCardLine.SOHStdQuantity = CDbl(drv("SOHStdQuantity"))
                    typFML_BatchCardLine.ProductCost = CDbl(drv("ProductCost"))
                    typFML_BatchCardLine.SOHStdQtyCompleted = CDbl(drv("SOHStdQtyCompleted"))
                    typFML_BatchCardLine.IsPackaging = CInt(drv("IsPackaging"))
                    typFML_BatchCardLine.IsPrePack = CInt(drv("IsPrePack"))
                    typFML_BatchCardLine.MixName = drv("MixName").ToString
                    ' Wastage and the columns below go through GetValue with 6 as the second
                    ' argument rather than a direct cast.
                    typFML_BatchCardLine.Wastage = gcmlFunction.GetValue(drv("Wastage").ToString, 6)
                    ' The SELECT sends TargetAmount as formatted text, e.g. 12.5 becomes "12.500
                    ' Kg", or '' when zero. The unit and spaces are stripped here so "12.500 Kg"
                    ' becomes "12.500" before conversion.
                    sWastage = drv("TargetAmount").ToString
                    sWastage = sWastage.Replace("Kg", "")
                    sWastage = sWastage.Replace(" ", "")
                    typFML_BatchCardLine.TargetAmount = gcmlFunction.GetValue(sWastage, 6)
                    typFML_BatchCardLine.TargetUOMID = CLng(drv("TargetUOMID"))
                    ' NonInventory comes from a LEFT JOIN on Product and can be DBNull. Its
                    ' ToString gives an empty string, which Val turns into 0 instead of throwing
                    ' as CInt would.
                    typFML_BatchCardLine._NonInventory = CInt(Val(drv("NonInventory").ToString))
                    typFML_BatchCardLine._SOHConvQty = gcmlFunction.GetValue(drv("SOHConvQty").ToString, 6)
                    typFML_BatchCardLine._ProductCode = drv("ProductCode").ToString()
                    typFML_BatchCardLine._ProductDesc = drv("ProductDesc").ToString()
                    typFML_BatchCardLine._UOMCode = drv("UOMCode").ToString()
                    typFML_BatchCardLine._UOMDesc = drv("UOMDesc").ToString()
                    typFML_BatchCardLine._PackGroupDesc = drv("PackGroupDesc").ToString()
                    typFML_BatchCardLine._DGClassDesc = drv("DGClassDesc").ToString()
                    typFML_BatchCardLine._UNIDNumber = drv("UNIDNumber").ToString()
                    typFML_BatchCardLine._EPGNumber = drv("EPGNumber").ToString()
                    typFML_BatchCardLine._HazChem = drv("HazChem").ToString()
                    typFML_BatchCardLine._ProductShortDesc = drv("ProductShortDesc").ToString()
                    ' Product can be absent through the LEFT JOIN, so these two IDs are only set
                    ' when present; otherwise the object keeps its own default.
                    If Not IsDBNull(drv("SOH_UOMID")) Then
                        typFML_BatchCardLine._SOH_UOMID = CLng(drv("SOH_UOMID"))
                    End If
                    If Not IsDBNull(drv("Storage_UOMID")) Then
                        typFML_BatchCardLine._Storage_UOMID = CLng(drv("Storage_UOMID"))
                    End If
                    drv = Nothing
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardLine
    End Function
    ''' <summary>
    ''' Replaces typBatchCard.BatchLines with one object per stored line of the card, in the order
    ''' the query returns them.
    ''' </summary>
    Public Shared Sub PopulateBatchCardLines(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars)
        Try
            Dim dtvView As DataView = clsBatchCardLine.GetBatchCardLines(typBatchCard.ID, typConnection)
            Dim typBatchLine As cls_FML_BatchCardLine
            If dtvView Is Nothing Then
                ' An empty array, not Nothing, so callers and SaveBatchCardLines can loop over
                ' Length without a null check.
                ReDim typBatchCard.BatchLines(-1)
                Return
            End If

            ' The array is sized to the row count first, so index l of the array matches row l of
            ' the view.
            ReDim typBatchCard.BatchLines(dtvView.Count - 1)
            For l As Integer = 0 To dtvView.Count - 1
                ' Each call receives the whole view and picks its row by index; an out-of-range
                ' index cannot occur here because l stays below Count.
                typBatchLine = clsBatchCardLine.Populate_FML_BatchCardLine(dtvView, typConnection, l)
                typBatchCard.BatchLines(l) = typBatchLine
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "SQL"
    ''' <summary>
    ''' Builds a single INSERT for one line. Only Notes and MixName go through Str2SQL; the numeric
    ''' properties are concatenated as their string form. ID and SOHStdQtyCompleted are not written;
    ''' the latter is filled later by UpdateQtyCompleted.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardLine(ByVal typFML_BatchCardLine As cls_FML_BatchCardLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFML_BatchCardLine
                sSQL = " INSERT INTO [FML_BatchCardLine] "
                sSQL &= " ( "
                sSQL &= "  [BatchCardID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [StdQuantity] "
                sSQL &= ", [UOMID] "
                sSQL &= ", [ActualQuantity] "
                sSQL &= ", [Notes] "
                sSQL &= ", [SOHStdQuantity] "
                sSQL &= ", [SOHActualQty] "
                sSQL &= ", [ProductCost] "
                sSQL &= ", [IsPackaging] "
                sSQL &= ", [IsPrePack] "
                sSQL &= ", [MixName] "
                sSQL &= ", [Wastage] "
                sSQL &= ", [TargetAmount] "
                sSQL &= ", [TargetUOMID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .BatchCardID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .StdQuantity
                sSQL &= ", " & .UOMID
                sSQL &= ", " & .ActualQuantity
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .SOHStdQuantity
                sSQL &= ", " & .SOHActualQty
                sSQL &= ", " & .ProductCost
                ' The two flags are cast to Integer so they are written as numbers.
                sSQL &= ", " & CInt(.IsPackaging)
                sSQL &= ", " & CInt(.IsPrePack)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MixName)
                sSQL &= ", " & .Wastage
                sSQL &= ", " & .TargetAmount
                sSQL &= ", " & .TargetUOMID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the text becomes a call to LogCriticalError naming this method, so a
            ' batch built from these strings still runs a statement, and the handler is also told.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Same column list and value formatting as the insert, but keyed on the line's ID, so .ID must
    ''' already hold the stored row's ID. SOHStdQtyCompleted is left untouched.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardLine(ByVal typFML_BatchCardLine As cls_FML_BatchCardLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFML_BatchCardLine
                sSQL = " UPDATE [FML_BatchCardLine] "
                sSQL &= " SET "
                sSQL &= "  [BatchCardID] = " & .BatchCardID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [StdQuantity] = " & .StdQuantity
                sSQL &= ", [UOMID] = " & .UOMID
                sSQL &= ", [ActualQuantity] = " & .ActualQuantity
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [SOHStdQuantity] = " & .SOHStdQuantity
                sSQL &= ", [SOHActualQty] = " & .SOHActualQty
                sSQL &= ", [ProductCost] = " & .ProductCost
                sSQL &= ", [IsPackaging] = " & CInt(.IsPackaging)
                sSQL &= ", [IsPrePack] = " & CInt(.IsPrePack)
                sSQL &= ", [MixName] = " & typConnection.dbcConnector.Str2SQL(.MixName)
                sSQL &= ", [Wastage] = " & .Wastage
                sSQL &= ", [TargetAmount] = " & .TargetAmount
                sSQL &= ", [TargetUOMID] = " & .TargetUOMID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the line SELECT with every joined lookup. sCondition is appended after the last JOIN
    ''' as it stands, so it must supply its own WHERE or ORDER BY keyword, as GetBatchCardLines
    ''' does.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  FML_BatchCardLine.[ID] "
            sSQL &= ", FML_BatchCardLine.[BatchCardID] "
            sSQL &= ", FML_BatchCardLine.[ProductID] "
            sSQL &= ", FML_BatchCardLine.[StdQuantity] "
            sSQL &= ", FML_BatchCardLine.[UOMID] "
            sSQL &= ", FML_BatchCardLine.[ActualQuantity] "
            sSQL &= ", FML_BatchCardLine.[Notes] "
            sSQL &= ", FML_BatchCardLine.[SOHStdQuantity] "
            sSQL &= ", FML_BatchCardLine.[SOHActualQty] "
            sSQL &= ", FML_BatchCardLine.[ProductCost] "
            sSQL &= ", FML_BatchCardLine.[SOHStdQtyCompleted] "
            sSQL &= ", FML_BatchCardLine.[IsPackaging] "
            sSQL &= ", FML_BatchCardLine.[IsPrePack] "
            sSQL &= ", FML_BatchCardLine.[MixName] "
            sSQL &= ", FML_BatchCardLine.Wastage "
            ' TargetAmount is returned as text rounded to 3 decimals with " Kg" appended, or as an
            ' empty string for 0. Populate_FML_BatchCardLine strips this back to a number, so the
            ' two must change together.
            sSQL &= ", CASE WHEN FML_BatchCardLine.[TargetAmount] = 0 THEN"
            sSQL &= "   ''  "
            sSQL &= " ELSE "
            sSQL &= "   CAST (CAST([TargetAmount] AS DECIMAL(10,3)) AS NVARCHAR(50))+' Kg' "
            sSQL &= "END AS [TargetAmount] "
            ' NULL TargetUOMID becomes 0, so the CLng in Populate_FML_BatchCardLine does not fail
            ' on it.
            sSQL &= ", ISNULL(TargetUOMID,0) AS TargetUOMID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_UOM", "P_UOM_ML", "UOMDesc")
            ' Negative when less was used than the standard; e.g. actual 9 against standard 10
            ' gives -1.
            sSQL &= ", [ActualQuantity] - [StdQuantity] AS VarianceQty "
            sSQL &= ", Product.NonInventoryItem AS NonInventory "
            ' Constant 0 column, kept so the result has the same shape as the in-memory parts
            ' table.
            sSQL &= ", CAST (0 AS Decimal(18,6)) AS BaseUOMConvQty "
            ' Factor from the line's unit to the product's SOH unit. It is 1 when the units are
            ' the same; otherwise it is the ProdAltUOM conversion for this product and unit, or 0
            ' when none exists. SaveBatchCardLines looks the factor up again when it is 0.
            sSQL &= ", CAST(CASE WHEN FML_BatchCardLine.[UOMID] = Product.SOH_UOMID THEN " & vbNewLine
            sSQL &= "      1 " & vbNewLine
            sSQL &= " ELSE "
            sSQL &= "      ISNULL(ProdAltUOM.ConversionQty,0)  " & vbNewLine
            sSQL &= " END AS Decimal(16,8)) AS SOHConvQty "
            sSQL &= ", P_DGClass.Description AS DGClassDesc "
            sSQL &= ", Product.DGUNIDNumber AS UNIDNumber "
            sSQL &= ", Product.DGEPGNumber AS EPGNumber "
            sSQL &= ", P_PackGroup.Description AS PackGroupDesc "
            sSQL &= ", Product.HazChem "
            sSQL &= ", Product.TraceabilityID "
            sSQL &= ", Product.SOH_UOMID "
            sSQL &= ", Product.Storage_UOMID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "ShortDescription", "Product", "Product_ML", "ProductShortDesc")
            sSQL &= " FROM [FML_BatchCardLine] "
            sSQL &= " LEFT JOIN Product ON Product.ID = FML_BatchCardLine.ProductID "
            ' The language filter sits inside the ON clause rather than in WHERE, so products
            ' without a translation in the current language still return their line.
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND "
            sSQL &= " Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            ' Matched on both product and the line's unit, so each line joins at most the
            ' conversion row for its own unit, assuming one row per product and unit.
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = FML_BatchCardLine.ProductID "
            sSQL &= " AND ProdAltUOM.UOMID = FML_BatchCardLine.UOMID "
            sSQL &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = [FML_BatchCardLine].[UOMID] "
            sSQL &= " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID "
            sSQL &= " AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            sSQL &= " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSQL &= " LEFT JOIN Param AS P_PackGroup ON P_PackGroup.ID = Product.DGPackGroupID "

            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Get"
    ''' <summary>
    ''' Builds an empty, unsaved table with every column that Populate_FML_BatchCardLine reads, so
    ''' rows added here can be turned into line objects. It adds working columns such as Quantity,
    ''' OutstandingQty, StockTakeQty and Delete that the database query does not return. On failure
    ''' the returned view has no table.
    ''' </summary>
    Public Shared Function InitialisePartsDataview(ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvView As New DataView
        Try
            Dim dtTable As New DataTable("Table")
            dtTable.Columns.Add(New DataColumn("ID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("BatchCardID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("StdQuantity", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtTable.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtTable.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("ActualQuantity", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("Notes", GetType(String)))
            dtTable.Columns.Add(New DataColumn("VarianceQty", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("NonInventory", GetType(Integer)))
            dtTable.Columns.Add(New DataColumn("Wastage", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("TargetAmount", GetType(String)))
            dtTable.Columns.Add(New DataColumn("TargetUOMID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("BaseUOMConvQty", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("SOHConvQty", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("SOHStdQuantity", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("SOHActualQty", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("ProductCost", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("DGClassDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("UNIDNumber", GetType(String)))
            dtTable.Columns.Add(New DataColumn("EPGNumber", GetType(String)))
            dtTable.Columns.Add(New DataColumn("PackGroupDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("HazChem", GetType(String)))
            dtTable.Columns.Add(New DataColumn("ProductShortDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("TraceabilityID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("SOHStdQtyCompleted", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("IsPackaging", GetType(Integer)))
            dtTable.Columns.Add(New DataColumn("IsPrePack", GetType(Integer)))
            dtTable.Columns.Add(New DataColumn("MixName", GetType(String)))
            dtTable.Columns.Add(New DataColumn("SOH_UOMID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("Storage_UOMID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("SOHQuantity", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("OutstandingQty", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("StockTakeQty", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("Delete", GetType(Integer)))
            ' The table is placed in a DataSet because SetDefault is called with a DataSet, as it
            ' is for query results in GetBatchCardLines.
            Dim dstView As New DataSet
            dstView.Tables.Add(dtTable)
            gcmlFunction.SetDefault(dstView, "")
            dtvView = New DataView(dtTable)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function
    ''' <summary>
    ''' Fills one row of the parts table from a formula line, scaled to decThisQty. ID, BatchCardID,
    ''' ActualQuantity and the other columns not set here keep whatever the row already held.
    ''' </summary>
    Public Shared Sub PopulatePartsLine(ByVal rowPart As DataRow, ByVal typFormulaLine As cls_FML_FormulaLine, ByVal decThisQty As Decimal, ByVal decCompletionRatio As Decimal, ByVal typConnection As clsConnectionVars)
        Try
            rowPart("ProductID") = typFormulaLine.ProductID
            rowPart("ProductCode") = typFormulaLine._ProductCode
            rowPart("ProductDesc") = typFormulaLine._ProductDesc
            rowPart("StdQuantity") = decThisQty
            ' Converts the standard quantity to the SOH unit with the formula line's factor; e.g.
            ' 2.5 at a factor of 1000 gives 2500.
            rowPart("SOHStdQuantity") = decThisQty * typFormulaLine._SOHConversionQty
            ' Matches ActualQuantity minus StdQuantity from the SELECT with nothing used yet: a
            ' new row of 2.5 starts at a variance of -2.5.
            rowPart("VarianceQty") = decThisQty * -1
            rowPart("UOMID") = typFormulaLine.UOMID
            rowPart("UOMCode") = typFormulaLine._UOMCode
            rowPart("UOMDesc") = typFormulaLine._UOMDesc
            rowPart("NonInventory") = typFormulaLine._NonInventory
            rowPart("Wastage") = typFormulaLine._Wastage
            rowPart("DGClassDesc") = typFormulaLine._DGClassDesc
            rowPart("UNIDNumber") = typFormulaLine._UNIDNumber
            rowPart("EPGNumber") = typFormulaLine._EPGNumber
            rowPart("PackGroupDesc") = typFormulaLine._PackGroupDesc
            rowPart("HazChem") = typFormulaLine._HazChem
            rowPart("TraceabilityID") = typFormulaLine._TraceabilityID
            rowPart("ProductShortDesc") = typFormulaLine._ProductShortDesc
            rowPart("SOHConvQty") = typFormulaLine._SOHConversionQty
            rowPart("IsPackaging") = typFormulaLine.IsPackaging
            rowPart("IsPrePack") = typFormulaLine.IsPrePack
            ' The line's MixName comes from the formula line's parent mix name, which
            ' UpdateQtyCompleted later uses with ProductID to match used parts.
            rowPart("MixName") = typFormulaLine._ParentMixName
            rowPart("Wastage") = typFormulaLine._Wastage
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an empty table holding product identity, the DG class, UN ID, EPG, pack group and
    ''' HazChem texts, a quantity and its unit. Unlike the parts table, no SetDefault is applied. On
    ''' failure the view has no table.
    ''' </summary>
    Public Shared Function InitialiseDGDetailDataView(ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvView As New DataView
        Try
            Dim dtTable As New DataTable("Table")
            dtTable.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtTable.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("DGClassDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("UNIDNumber", GetType(String)))
            dtTable.Columns.Add(New DataColumn("PackGroupDesc", GetType(String)))
            dtTable.Columns.Add(New DataColumn("EPGNumber", GetType(String)))
            dtTable.Columns.Add(New DataColumn("HazChem", GetType(String)))
            dtTable.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dtTable.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dtTable.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtTable.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            dtvView = New DataView(dtTable)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function
    ''' <summary>
    ''' Runs the line SELECT for one batch card and wraps the first result table in a view.
    ''' </summary>
    Public Shared Function GetBatchCardLines(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvView As New DataView
        Try
            Dim sSQL As String = ""
            Dim sCriteria As String = ""
            Dim hshOrder As New Hashtable
            sCriteria = "WHERE BatchCardID = " & lBatchCardID
            sSQL = GetSQL_FML_BatchCardLine(typConnection, sCriteria)
            Dim dstView As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only the Error result is handled; any other result, including an empty set, falls
            ' through, so a card with no lines gives a view with zero rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstView)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Leaves the Try with dtvView still the empty DataView created above, which
                    ' has no table.
                    Exit Try
            End Select
            gcmlFunction.SetDefault(dstView, "")
            dtvView = New DataView(dstView.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Replaces all stored lines of the card with the current BatchLines array. First one statement
    ''' deletes every line for the card, then all inserts run together as a second batch, so stored
    ''' line IDs are new after each save. Returns False as soon as either step reports failure.
    ''' </summary>
    Public Shared Function SaveBatchCardLines(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = True
        Try
            Dim sSQL As String = ""
            ' A Nothing array becomes empty, so the delete still runs and the loop does nothing,
            ' leaving the card with no lines.
            If typBatchCard.BatchLines Is Nothing Then
                ReDim typBatchCard.BatchLines(-1)
            End If
            sSQL = "DELETE FROM FML_BatchCardLine WHERE BatchCardID = " & typBatchCard.ID
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not blnOK Then Return False
            sSQL = ""
            For i As Integer = 0 To typBatchCard.BatchLines.Length - 1
                With typBatchCard.BatchLines(i)
                    ' Each line is re-pointed at this card before its insert is built, so lines
                    ' copied from elsewhere are saved under this card.
                    .BatchCardID = typBatchCard.ID
                    ' A zero factor is taken to mean it was never set, and it is looked up from
                    ' ProdAltUOM for the line's product and unit; -1 is passed as the lookup's
                    ' first ID argument. A real factor of 0 from the SELECT, meaning no conversion
                    ' row, leads to a second lookup here.
                    If ._SOHConvQty = 0 Then
                        Dim typSOHProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, .ProductID, .UOMID)
                        ._SOHConvQty = CDec(typSOHProdAltUOM.ConversionQty)
                    End If
                    ' SOH quantities are recalculated from the factor on every save rather than
                    ' trusted from the object; e.g. factor 1000 and actual 2.5 store 2500.
                    .SOHActualQty = ._SOHConvQty * .ActualQuantity
                    .SOHStdQuantity = ._SOHConvQty * .StdQuantity
                End With
                ' Each insert is followed by a space and a line break so all of them run as one
                ' batch in a single ExecTransaction call.
                sSQL &= GetSQL_Insert_FML_BatchCardLine(typBatchCard.BatchLines(i), typConnection) & " " & vbNewLine
            Next
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not blnOK Then Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return blnOK
    End Function
#End Region

#Region "Internal"
    'Create method to update Qty Completed
    Friend Shared Function UpdateQtyCompleted(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Sets each line's SOHStdQtyCompleted to the total UsedQty recorded for the same card,
        ' ProductID and MixName in FML_BatchCardPartsUsed. For example, used rows of 3 and 4 for
        ' one product and mix give 7. The INNER JOIN leaves lines with no used parts at their
        ' previous value, and SQL equality never matches NULL mix names. Returns the result of
        ' ExecTransaction, or False after an exception.
        Try
            Dim sSQL As String = ""

            sSQL &= "UPDATE FML_BatchCardLine SET SOHStdQtyCompleted = Lines.UsedQty " & vbNewLine
            sSQL &= "FROM FML_BatchCardLine " & vbNewLine
            sSQL &= "INNER JOIN ( " & vbNewLine
            sSQL &= vbTab & "SELECT SUM(UsedQty) AS UsedQty " & vbNewLine
            sSQL &= vbTab & ", ProductID " & vbNewLine
            sSQL &= vbTab & ", MixName " & vbNewLine
            sSQL &= vbTab & "FROM FML_BatchCardPartsUsed " & vbNewLine
            sSQL &= vbTab & "WHERE BatchCardID = " & lBatchCardID & vbNewLine
            sSQL &= vbTab & "GROUP BY ProductID, MixName " & vbNewLine
            sSQL &= ") AS Lines ON Lines.ProductID = FML_BatchCardLine.ProductID AND Lines.MixName = FML_BatchCardLine.MixName " & vbNewLine
            sSQL &= "WHERE FML_BatchCardLine.BatchCardID = " & lBatchCardID

            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region

End Class
