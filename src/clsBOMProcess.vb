''' <summary>
''' Maps rows of the MFG_BOMProcess table to cls_MFG_BOMProcess objects and back, building SELECT,
''' INSERT, UPDATE and DELETE statements as plain SQL text by string concatenation.
''' GetSQL_MFG_BOMProcess builds the shared SELECT, which joins product, other-BOM, unit-of-measure
''' and work-centre data. GetMFG_BOMProcess and both GetBOMProcesses overloads run that SELECT
''' through the dbcConnector on the passed clsConnectionVars, and Populate_MFG_BOMProcess turns one
''' result row into an object, so the column aliases in the SELECT must match the names Populate
''' reads. Every method catches exceptions and passes them to chlHandler.Err_Handler, and the caller
''' then receives the default set at the top of the method; the query builders return an EXEC
''' LogCriticalError statement instead. The DataSet overload of GetBOMProcesses renumbers sorting
''' positions and parent links when one BOM's processes are merged into another, and
''' InitialisePartsDataview returns an empty view that has only a column layout.
''' </summary>
Public Class clsBOMProcess
    ''' <summary>
    ''' Reads row lRow of the first table into a new object. The row must come from
    ''' GetSQL_MFG_BOMProcess, or from a query with the same aliases. lRow is narrowed with CInt and
    ''' must be below the row count; otherwise the indexer throws and the outer Catch reports the
    ''' error. A DBNull in any column converted here with CLng, CDec or CStr also throws, and the
    ''' returned object keeps only the fields assigned before that column.
    ''' </summary>
    Public Shared Function Populate_MFG_BOMProcess(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_BOMProcess
        Populate_MFG_BOMProcess = New cls_MFG_BOMProcess

        Try
            ' DatasetIsEmpty has three outcomes. False means there are rows to read; Error is
            ' reported; True, meaning no rows, matches neither branch, so a blank object is
            ' returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Lines from ID down to ApplyProductGrainOrientation are the persisted
                        ' columns. They are the same set that the INSERT and UPDATE builders below
                        ' write back, except ID, which neither builder writes.
                        Populate_MFG_BOMProcess.ID = CLng(.Item("ID"))
                        Populate_MFG_BOMProcess.BOMID = CLng(.Item("BOMID"))
                        Populate_MFG_BOMProcess.OtherBOMID = CLng(.Item("OtherBOMID"))
                        Populate_MFG_BOMProcess.ParentID = CLng(.Item("ParentID"))
                        Populate_MFG_BOMProcess.StatusID = CLng(.Item("StatusID"))
                        Populate_MFG_BOMProcess.TopLevel = CLng(.Item("TopLevel"))
                        Populate_MFG_BOMProcess.SortingPosition = CLng(.Item("SortingPosition"))
                        Populate_MFG_BOMProcess.ProductID = CLng(.Item("ProductID"))
                        Populate_MFG_BOMProcess.Quantity = CDec(.Item("Quantity"))
                        Populate_MFG_BOMProcess.UOMID = CLng(.Item("UOMID"))
                        Populate_MFG_BOMProcess.Level = CInt(.Item("Level"))
                        ' The stored value is cast straight to the YesNoType enum, so the database
                        ' value must be one of that enum's numbers.
                        Populate_MFG_BOMProcess.DebitAssemblyOnly = CType(.Item("DebitAssemblyOnly"), DBConnector.YesNoType)
                        Populate_MFG_BOMProcess.WorkCentreID = CLng(.Item("WorkCentreID"))
                        Populate_MFG_BOMProcess.DrawingReference = CStr(.Item("DrawingReference"))
                        Populate_MFG_BOMProcess.UnitLength = CDec(.Item("UnitLength"))
                        Populate_MFG_BOMProcess.UnitWidth = CDec(.Item("UnitWidth"))
                        Populate_MFG_BOMProcess.UnitCount = CDec(.Item("UnitCount"))
                        Populate_MFG_BOMProcess.ApplyProductGrainOrientation = CType(.Item("ApplyProductGrainOrientation"), DBConnector.YesNoType)

                        ' BOMProcessID is filled from ID, not from the BOMProcessID alias in the
                        ' SELECT, so both properties hold the same key.
                        Populate_MFG_BOMProcess.BOMProcessID = CLng(.Item("ID"))
                        ' Fields with a leading underscore carry display and lookup data from
                        ' joined tables and are never written back. ToString on DBNull gives an
                        ' empty string, so a process with no matching work centre gets empty text
                        ' here instead of an error.
                        Populate_MFG_BOMProcess._WorkCentreCode = .Item("WorkCentreCode").ToString
                        Populate_MFG_BOMProcess._WorkCentreDescription = .Item("WorkCentreDescription").ToString

                        ' IsAddedBOM is a constant column that the SELECT emits as 1 or 0
                        ' according to its bIsAddedBOM argument, not a stored column.
                        Populate_MFG_BOMProcess._IsAddedBOM = CType(.Item("IsAddedBOM"), DBConnector.YesNoType)
                        Populate_MFG_BOMProcess._Description = .Item("Description").ToString
                        ' The version is reset first so that it stays 0 unless both tests below
                        ' pass. Any exception from the check or the conversion is caught and
                        ' ignored, so the version still reads 0. Because And is used rather than
                        ' AndAlso, both conditions are always evaluated.
                        Populate_MFG_BOMProcess._OtherBOMVersion = 0
                        Try
                            ' Example: OtherBOMID 15 with OtherBOM.Version 3 gives 3; OtherBOMID 0
                            ' keeps 0 whatever Version holds.
                            If Not IsDBNull(.Item("Version")) And .Item("OtherBOMID") > 0 Then
                                Populate_MFG_BOMProcess._OtherBOMVersion = CInt(.Item("Version"))
                            End If
                        Catch ex As Exception

                        End Try

                        ' UOM code and description come from the P_UOM join on the process's own
                        ' UOMID, not on the product's stock unit, which is read separately as
                        ' SOH_UOMID.
                        Populate_MFG_BOMProcess._UOMCode = .Item("UOMCode").ToString
                        Populate_MFG_BOMProcess._UOMDescription = .Item("UOMDescription").ToString

                        Populate_MFG_BOMProcess._ProductCode = .Item("ProductCode").ToString
                        Populate_MFG_BOMProcess._ProductDesc = .Item("ProductDesc").ToString

                        ' Val reads the leading number of the text and returns 0 for empty or
                        ' non-numeric text. For example, "" gives 0 and "12abc" gives 12, so a
                        ' missing product yields 0 for these flags.
                        Populate_MFG_BOMProcess._ProductNonInventory = Val(.Item("NonInventoryItem").ToString)
                        Populate_MFG_BOMProcess._ProductMakeItem = Val(.Item("ProductMakeItem").ToString)
                        Populate_MFG_BOMProcess._ProductBuyItem = Val(.Item("ProductBuyItem").ToString)
                        ' Cost and wastage values are converted through gcmlFunction.GetValue with
                        ' a second argument of 6. The text form of the column is passed, so DBNull
                        ' arrives as an empty string.
                        Populate_MFG_BOMProcess._ProductWastagePercent = gcmlFunction.GetValue(.Item("ProductWastage").ToString, 6)
                        Populate_MFG_BOMProcess._SOH_UOMID = Val(.Item("SOH_UOMID").ToString)
                        Populate_MFG_BOMProcess._LastPurchaseCost = gcmlFunction.GetValue(.Item("LastPurchaseCost").ToString, 6)
                        Populate_MFG_BOMProcess._LastLabourCost = gcmlFunction.GetValue(.Item("LastLabourCost").ToString, 6)
                        Populate_MFG_BOMProcess._LastOverheadCost = gcmlFunction.GetValue(.Item("LastOverheadCost").ToString, 6)
                        Populate_MFG_BOMProcess._LastMaterialCost = gcmlFunction.GetValue(.Item("LastMaterialCost").ToString, 6)
                        Populate_MFG_BOMProcess._LastExternalProcCost = gcmlFunction.GetValue(.Item("LastExternalProcCost").ToString, 6)
                        Populate_MFG_BOMProcess._useMFGProductGrainOrientation = Val(.Item("useMFGProductGrainOrientation").ToString)

                        ' The SELECT already turns this column into 0 when the product has a
                        ' second or third colour object, and isnull turns a missing value into 0.
                        ' The -1 argument therefore only matters when the incoming text is empty.
                        Populate_MFG_BOMProcess._SubstituteProductColourObjectID = Val(gcmlFunction.GetValue(CStr(.Item("ProductColourObjectID")), -1))
                    End With
                ' The connector keeps the exception from its failed query, and that exception, not
                ' a local one, is handed to the handler.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. If the builder itself failed, the EXEC
    ''' LogCriticalError text it returned is what gets executed here.
    ''' </summary>
    Public Shared Function UpdateMFG_BOMProcess(ByVal typMFG_BOMProcess As cls_MFG_BOMProcess, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateMFG_BOMProcess = False

        Try
            Dim sSQL As String = ""

            ' The UPDATE writes every persisted column from the object, so the object must be
            ' fully loaded. Any field left at its default overwrites the stored value.
            sSQL = GetSQL_Update_MFG_BOMProcess(typMFG_BOMProcess, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' The column list and VALUES list must stay in the same order, 17 entries each. ID is left out
    ''' of both. Numbers and YesNoType enums are appended without quotes; VB string concatenation
    ''' writes an enum as its underlying number. DrawingReference is the only text column and the
    ''' only value passed through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_BOMProcess(ByVal typMFG_BOMProcess As cls_MFG_BOMProcess, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_MFG_BOMProcess = ""

        Try
            With typMFG_BOMProcess
                GetSQL_Insert_MFG_BOMProcess = " INSERT INTO [MFG_BOMProcess] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & " ( "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & "  [BOMID] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [OtherBOMID] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [ParentID] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [StatusID] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [TopLevel] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [SortingPosition] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [ProductID] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [Quantity] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [UOMID] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [Level] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [DebitAssemblyOnly] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [WorkCentreID] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [DrawingReference] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [UnitLength] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [UnitWidth] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [UnitCount] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", [ApplyProductGrainOrientation] "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & " ) "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & " VALUES "
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & " ( "
                ' The first value has two leading spaces instead of a comma, which mirrors the
                ' column list above.
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & "  " & .BOMID
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .OtherBOMID
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .ParentID
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .StatusID
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .TopLevel
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .SortingPosition
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .ProductID
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .Quantity
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .UOMID
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .Level
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .DebitAssemblyOnly
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .WorkCentreID
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .UnitLength
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .UnitWidth
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .UnitCount
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & ", " & .ApplyProductGrainOrientation
                GetSQL_Insert_MFG_BOMProcess = GetSQL_Insert_MFG_BOMProcess & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives an executable statement that names this method,
            ' instead of a half-built INSERT.
            GetSQL_Insert_MFG_BOMProcess = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Sets every persisted column and matches the row by the object's ID. For example, ID 42 ends
    ''' the text with "WHERE  [ID]  = 42". An object whose ID is still 0 updates only a row with ID
    ''' 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_BOMProcess(ByVal typMFG_BOMProcess As cls_MFG_BOMProcess, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_MFG_BOMProcess = ""

        Try
            With typMFG_BOMProcess
                GetSQL_Update_MFG_BOMProcess = " UPDATE [MFG_BOMProcess] "
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & " SET "
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & "  [BOMID] = " & .BOMID
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [OtherBOMID] = " & .OtherBOMID
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [ParentID] = " & .ParentID
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [StatusID] = " & .StatusID
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [TopLevel] = " & .TopLevel
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [SortingPosition] = " & .SortingPosition
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [ProductID] = " & .ProductID
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [Quantity] = " & .Quantity
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [UOMID] = " & .UOMID
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [Level] = " & .Level
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [DebitAssemblyOnly] = " & .DebitAssemblyOnly
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [WorkCentreID] = " & .WorkCentreID
                ' Text goes through Str2SQL exactly as in the INSERT builder, so both statements
                ' quote DrawingReference the same way.
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [DrawingReference] = " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [UnitLength] = " & .UnitLength
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [UnitWidth] = " & .UnitWidth
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [UnitCount] = " & .UnitCount
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & ", [ApplyProductGrainOrientation] = " & .ApplyProductGrainOrientation

                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & " WHERE "
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & " [ID] "
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & " = "
                GetSQL_Update_MFG_BOMProcess = GetSQL_Update_MFG_BOMProcess & .ID
            End With
        Catch ex As Exception
            ' This is the same fallback as the INSERT builder. UpdateMFG_BOMProcess executes
            ' whichever string comes back.
            GetSQL_Update_MFG_BOMProcess = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Only the ID of the passed object is used. The result is a single-row DELETE, and nothing
    ''' here removes child rows whose ParentID points at this row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_BOMProcess(ByVal typBOMProcess As cls_MFG_BOMProcess, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_MFG_BOMProcess = ""

        Try
            GetSQL_Delete_MFG_BOMProcess = " DELETE FROM [MFG_BOMProcess] "
            ' For example, ID 42 gives " DELETE FROM [MFG_BOMProcess]  WHERE [ID] = 42".
            GetSQL_Delete_MFG_BOMProcess = GetSQL_Delete_MFG_BOMProcess & " WHERE [ID] = " & typBOMProcess.ID
        Catch ex As Exception
            GetSQL_Delete_MFG_BOMProcess = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the shared SELECT. sCondition is appended verbatim after the last join, so it
    ''' supplies the whole WHERE and ORDER BY text. The join line ends in a space, so a condition
    ''' without a leading space still parses. bIsAddedBOM only changes the constant IsAddedBOM
    ''' column.
    ''' </summary>
    Public Shared Function GetSQL_MFG_BOMProcess(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional ByVal bIsAddedBOM As Boolean = False) As String
        GetSQL_MFG_BOMProcess = ""

        Try
            GetSQL_MFG_BOMProcess = " SELECT "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "  MFG_BOMProcess.[ID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[BOMID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[OtherBOMID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[ParentID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[StatusID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[TopLevel] "
            ' SortingPosition is cast to bigint so that the column comes back as 64-bit. The
            ' DataSet overload of GetBOMProcesses writes Long positions into it, and Populate
            ' reads it with CLng.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", CAST(MFG_BOMProcess.[SortingPosition] AS Bigint) AS SortingPosition"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[ProductID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[Quantity] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[UOMID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[Level] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[DebitAssemblyOnly] "
            ' CInt(1) and CInt(0) concatenate as the digits 1 and 0. Every row of the result
            ' carries the same flag.
            If bIsAddedBOM Then
                GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", " & CInt(1) & " AS IsAddedBOM "
            Else
                GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", " & CInt(0) & " AS IsAddedBOM "
            End If
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[WorkCentreID] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[DrawingReference] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[UnitLength] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[UnitWidth] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[UnitCount] "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[ApplyProductGrainOrientation] "
            ' ID is selected a second time under this alias for consumers that bind to
            ' BOMProcessID. Populate reads ID instead.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", MFG_BOMProcess.[ID] as BOMProcessID "
            ' When the line points at another BOM, the description is that BOM's name; otherwise
            ' it is the product code. If there is no product either, the LEFT JOIN leaves it NULL,
            ' and Populate turns NULL into empty text.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", CASE WHEN MFG_BOMProcess.OtherBOMID > 0 THEN"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "   OtherBOM.Name "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "ELSE"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "   Product.Code "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "END AS Description "
            ' Version is 0 for ordinary product lines, so only lines that reference another BOM
            ' carry a real version.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", CASE WHEN MFG_BOMProcess.OtherBOMID > 0 THEN "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "   OtherBOM.Version "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "  ELSE "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "   0 "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "END AS Version "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.Code AS ProductCode"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.LongDescription AS ProductDesc "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.NonInventoryItem "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.MakeItem AS ProductMakeItem"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.BuyItem AS ProductBuyItem"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.Wastage AS ProductWastage"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.SOH_UOMID "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", P_UOM.Code AS UOMCode "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", P_UOM.Description AS UOMDescription "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.LastPurchaseCost "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.LastLabourCost "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.LastOverheadCost "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.LastMaterialCost "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.LastExternalProcCost "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.useMFGProductGrainOrientation "
            ' When either extra colour object is set, the sum is above 0 and the result is 0. When
            ' both are 0, the product's own colour object is used, or 0 if it is NULL. If either
            ' extra value is NULL, the sum is NULL, the WHEN fails, and the ELSE branch applies.
            ' For example, 5 and 0 give 0, while 0 and 0 with ProductColourObjectID 9 give 9.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", CASE WHEN Product.ProductColourObjectID2 + Product.ProductColourObjectID3 > 0 THEN"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "  0 "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "ELSE"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "  isnull(Product.ProductColourObjectID, 0) "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & "END AS ProductColourObjectID "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", Product.ProductColourID "

            ' isnull makes processes with no work centre return empty strings instead of NULL.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", isnull(WC.Code, '') AS WorkCentreCode"
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & ", isnull(WC.Description, '')  AS WorkCentreDescription"

            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & " FROM [MFG_BOMProcess] "
            ' Every join is a LEFT JOIN, so a process row is returned even when its product, other
            ' BOM, unit or work centre does not exist. The joined columns are then NULL, apart
            ' from those wrapped in isnull or CASE above.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & " LEFT JOIN Product ON Product.ID = MFG_BOMProcess.ProductID "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & " LEFT JOIN MFG_BOM AS OtherBOM ON OtherBOM.ID = MFG_BOMProcess.OtherBOMID "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & " LEFT JOIN Param AS P_UOM ON P_UOM.ID = MFG_BOMProcess.UOMID "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & " LEFT JOIN Param AS P_Colour ON P_Colour.ID = Product.ProductColourID "
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & " LEFT JOIN MFG_WorkCentre AS WC ON WC.ID = MFG_BOMProcess.WorkCentreID "
            ' Whatever text the caller passes becomes part of the statement as it stands.
            GetSQL_MFG_BOMProcess = GetSQL_MFG_BOMProcess & sCondition
        Catch ex As Exception
            GetSQL_MFG_BOMProcess = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Loads every process of one BOM as an array of objects. The SELECT has no ORDER BY, so the
    ''' order is whatever the database returns. An empty result or a query error both give a
    ''' zero-length array, and the error is reported first.
    ''' </summary>
    Public Shared Function GetBOMProcesses(ByVal lBOMID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_BOMProcess()
        GetBOMProcesses = New cls_MFG_BOMProcess() {}

        Try
            With typConnection
                Dim lProcesses() As cls_MFG_BOMProcess = New cls_MFG_BOMProcess() {}
                Dim sSQL As String = ""
                sSQL = GetSQL_MFG_BOMProcess(" WHERE BOMID = " & lBOMID, typConnection)
                Dim dtsProcesses As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case .dbcConnector.DatasetIsEmpty(dtsProcesses)
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsProcesses.Tables(0)
                            ' ReDim takes the upper bound, so Count - 1 makes exactly Count slots;
                            ' for example, 3 rows give indices 0 to 2.
                            ReDim lProcesses(.Rows.Count - 1)
                            For iLoop As Integer = 0 To .Rows.Count - 1
                                ' Each call passes the whole DataSet and a row index, and Populate
                                ' checks DatasetIsEmpty again for every row.
                                lProcesses(iLoop) = Populate_MFG_BOMProcess(dtsProcesses, typConnection, iLoop)
                            Next
                        End With
                    Case DBConnector.TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, vbCritical)
                End Select
                ' This is assigned after the Select, so the empty and error cases still return the
                ' zero-length array created above, never Nothing.
                GetBOMProcesses = lProcesses
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' sSearchClause is appended verbatim, as in GetSQL_MFG_BOMProcess. Only the first returned row
    ''' is read, and no rows give a blank object.
    ''' </summary>
    Public Shared Function GetMFG_BOMProcess(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_BOMProcess
        GetMFG_BOMProcess = New cls_MFG_BOMProcess

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_BOMProcess(sSearchClause, typConnection)
            GetMFG_BOMProcess = Populate_MFG_BOMProcess(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw DataSet for one BOM instead of objects. With bIsAddedBOM True, the rows are
    ''' renumbered so they can follow rows that already exist. Each SortingPosition becomes the next
    ''' value after lMaxPosition, which is passed ByRef so the caller sees the last position used.
    ''' Each positive ParentID is replaced with the new position recorded for the parent's original
    ''' ID. With bIsAddedBOM False, rows and lMaxPosition are returned unchanged.
    ''' </summary>
    Public Shared Function GetBOMProcesses(ByVal lBOMID As Long, ByRef lMaxPosition As Long, ByVal bIsAddedBOM As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal sOrderBy As String = " ") As DataSet
        GetBOMProcesses = New DataSet

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            ' Maps an original process ID to the new sorting position given to that row. The map
            ' exists only for this call.
            Dim hsBOMProcess As New Collections.Hashtable


            sCondition = "WHERE BOMID = " & lBOMID
            ' The comparison ignores case, so "productcode" also selects the ParentID, ProductCode
            ' order. Any other value, including the default single space, sorts by
            ' SortingPosition.
            If sOrderBy.ToUpper = "PRODUCTCODE" Then
                sCondition = sCondition & " ORDER BY ParentID, ProductCode "
            Else
                sCondition = sCondition & " ORDER BY [SortingPosition] "
            End If


            sSQL = GetSQL_MFG_BOMProcess(sCondition, typConnection, bIsAddedBOM)

            GetBOMProcesses = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result falls into Case Else as well, and the loop then runs zero times.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(GetBOMProcesses)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else
                    For iLoop As Integer = 0 To GetBOMProcesses.Tables(0).Rows.Count - 1
                        If bIsAddedBOM Then
                            ' Example: lMaxPosition enters as 10 and there are three rows. They
                            ' receive positions 11, 12 and 13, and the caller's variable ends at
                            ' 13.
                            lMaxPosition = lMaxPosition + 1
                            GetBOMProcesses.Tables(0).Rows(iLoop).Item("SortingPosition") = lMaxPosition
                            Dim lParentID As Long = CLng(GetBOMProcesses.Tables(0).Rows(iLoop).Item("ParentID"))
                            ' A parent is looked up in the map filled by earlier iterations. A
                            ' child is therefore remapped only when its parent row came before it
                            ' in the chosen sort order. A ParentID of 0 marks a top row and is
                            ' left as 0.
                            If lParentID > 0 Then
                                GetBOMProcesses.Tables(0).Rows(iLoop).Item("ParentID") = hsBOMProcess.Item(lParentID)
                            End If
                            ' This row's position is recorded under its original ID after its own
                            ' ParentID has been handled, so later rows that name this row as
                            ' parent can be remapped.
                            hsBOMProcess.Item(GetBOMProcesses.Tables(0).Rows(iLoop).Item("ID")) = lMaxPosition
                        End If

                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ' CHECK IF PRODUCT EXISTS IN A BOM PROCESS (ANOTHER BOM) AND IS ACTIVE
    Public Shared Function IsProductInActiveBOM(ByVal lProductID As Long, ByVal bReturnBOMID As Boolean, ByVal typConnection As clsConnectionVars) As String
        ' Returns the first matching BOM, as its ID in text form or as its name depending on
        ' bReturnBOMID. Returns an empty string when no row matches, on a query error, or on an
        ' exception.
        Dim lBOMID As Long = 0
        Dim sBOMName As String = ""

        Try
            Dim sSQL As String = ""
            Dim hstIsDerived As New Collections.Hashtable
            Dim dtsProcess As DataSet
            Dim iRow As Integer

            ' The Active = 1 test is part of the inner join's ON clause, so processes belonging to
            ' inactive BOMs are dropped from the result.
            sSQL = "Select BOM.Name as BOMName, BOMP.*  from MFG_BOMProcess BOMP "
            sSQL = sSQL & "JOIN MFG_BOM as BOM on BOM.ID = BOMP.BOMID and BOM.Active = 1"
            sSQL = sSQL & " WHERE BOMP.ProductID = " & lProductID

            dtsProcess = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProcess)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else
                    With dtsProcess.Tables(0)
                        ' Both branches return inside the first iteration, so only row 0 is ever
                        ' examined. With several matching BOMs, the one reported depends on the
                        ' database's row order.
                        For iRow = 0 To .Rows.Count - 1
                            sBOMName = CStr(.Rows(iRow).Item("BOMName"))
                            lBOMID = CLng(.Rows(iRow).Item("BOMID"))

                            If bReturnBOMID Then
                                ' For example, BOMID 27 is returned as "27", which the caller must
                                ' convert back to a number.
                                Return CStr(lBOMID)
                            Else
                                Return sBOMName
                            End If
                        Next
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' This is reached only when the loop ran zero times, the query failed, or an exception was
        ' handled.
        Return ""
    End Function

    ''' <summary>
    ''' Builds an empty DataTable named "Table" with a fixed column layout and wraps it in a
    ''' DataView. No rows are loaded, so callers fill it themselves. On an exception, the default
    ''' DataView created first is returned, and it has no table.
    ''' </summary>
    Public Shared Function InitialisePartsDataview(ByVal typConnection As clsConnectionVars) As DataView
        InitialisePartsDataview = New DataView()

        Try
            Dim typDatatable As New DataTable("Table")

            ' Several names here differ from the aliases in GetSQL_MFG_BOMProcess, for example
            ' UOMDesc and UOMDescription, or BuyProduct and ProductBuyItem. Rows from that query
            ' therefore cannot be copied across by column name alone.
            typDatatable.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            typDatatable.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("ProductShortDesc", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            typDatatable.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            typDatatable.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("WorkCentre", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("WorkCentreID", GetType(Long)))
            typDatatable.Columns.Add(New DataColumn("WorkCentreDesc", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("DrawingReference", GetType(String)))
            typDatatable.Columns.Add(New DataColumn("UnitLength", GetType(Decimal)))
            typDatatable.Columns.Add(New DataColumn("UnitWidth", GetType(Decimal)))
            typDatatable.Columns.Add(New DataColumn("UnitCount", GetType(Decimal)))
            ' Buy and make flags are Integer columns here. Populate reads the same product flags
            ' from the query through Val.
            typDatatable.Columns.Add(New DataColumn("BuyProduct", GetType(Integer)))
            typDatatable.Columns.Add(New DataColumn("MakeProduct", GetType(Integer)))
            typDatatable.Columns.Add(New DataColumn("OtherBOMID", GetType(Long)))
            typDatatable.Columns.Add(New DataColumn("OtherBOMName", GetType(String)))

            typDatatable.Columns.Add(New DataColumn("BOMProcessID", GetType(Long)))

            typDatatable.Columns.Add(New DataColumn("ProductWastage", GetType(Long)))
            ' Both grain orientation columns are Boolean here, while cls_MFG_BOMProcess holds
            ' ApplyProductGrainOrientation as a YesNoType value.
            typDatatable.Columns.Add(New DataColumn("useMFGProductGrainOrientation", GetType(Boolean)))
            typDatatable.Columns.Add(New DataColumn("ApplyProductGrainOrientation", GetType(Boolean)))

            typDatatable.Columns.Add(New DataColumn("Level", GetType(Integer)))
            ' BOMID is typed Integer in this table, while the object and the query use Long IDs.
            typDatatable.Columns.Add(New DataColumn("BOMID", GetType(Integer)))
            typDatatable.Columns.Add(New DataColumn("SortingPosition", GetType(Long)))
            InitialisePartsDataview = New DataView(typDatatable)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

End Class
