' Reads, writes and adjusts rows of MFG_JobProcess, the lines of a manufacturing job, by building
' SQL text and running it through the connector passed in with the connection vars.
' GetSQL_MFG_JobProcess builds the shared SELECT, and Populate_MFG_JobProcess maps one row of its
' result into a cls_MFG_BOMProcess; the Get methods join these two steps. The GetSQL_Insert and
' GetSQL_Update builders feed the Insert and Update wrappers. UpdateMFG_JobProcessBinID walks open
' component lines, picks a bin with fncGetBin, and moves a stock date back through
' fncAddOperatingDays and fncIsOperatingDay, which share a shift-day and unavailable-date cache
' keyed by work centre and warehouse. Most failures go to the handler instead of being thrown, so
' callers get an empty object, an empty string, Nothing or False.
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBConnector.YesNoType
Imports ManageParameters
Imports ManageParameters.clsManageParameters
Imports ManageParameters.ReturnTypes


Public Class clsMFGJobProcess

	Private _lBinReplenMethodID As Long
	''' <summary>
	''' Work centre whose shift flags and unavailable dates are currently cached in _typShiftDays
	''' and _tblUnavailDates. Starting at -1 makes the first fncIsOperatingDay call load the cache
	''' for any other work centre, including 0.
	''' </summary>
	Private _lWorkCentreIDDays As Long = -1
	''' <summary>
	''' Warehouse half of the cache key used with _lWorkCentreIDDays. A change in either ID makes
	''' fncIsOperatingDay reload both the shift flags and the unavailable dates.
	''' </summary>
	Private _lWarehouseIDDays As Long = -1
	''' <summary>
	''' Weekday flags for the cached work centre. They are reset to Monday to Friday before every
	''' reload, so a failed or empty shift lookup leaves that default in place.
	''' </summary>
	Private _typShiftDays As New cls_Shift
	''' <summary>
	''' Unavailable days for the cached pair, keyed by Date with the time removed. Only the keys are
	''' used for lookups; the stored row index is never read.
	''' </summary>
	Private _tblUnavailDates As New System.Collections.Hashtable
	Private _chlHandler As CentralHandlerLibrary.Handler
	Private _dbcConnector As DBConnector.iDatabaseInterface
	''' <summary>
	''' The instance created here is replaced by the parameters object from the connection vars in
	''' the constructor.
	''' </summary>
	Private _prmParam As New ManageParameters.clsManageParameters
	Private _mlpProcessor As Multilingual.Processor
	Private _typConnectionVars As clsConnectionVars

	''' <summary>
	''' Instance methods use the handler and connector fields set here, so every instance must be
	''' built from a filled clsConnectionVars. The shared methods take the connection vars as an
	''' argument instead.
	''' </summary>
	Public Sub New(ByVal typConnection As clsConnectionVars)
		_typConnectionVars = typConnection
		_chlHandler = typConnection.chlHandler
		_dbcConnector = typConnection.dbcConnector
		_prmParam = typConnection.prmParameters
		_mlpProcessor = typConnection.mlpProcessor
	End Sub

	''' <summary>
	''' Maps row lRow of the view (the first row by default) into a new cls_MFG_BOMProcess. The view
	''' must have the column names produced by GetSQL_MFG_JobProcess, including the joined and
	''' computed ones, and JobID is stored in BOMID. CLng, CDec and CStr throw on DBNull; the Catch
	''' then reports the error and returns the object filled up to that point. A Nothing view gets
	''' the connector's last error reported and an empty object back.
	''' </summary>
	Public Shared Function Populate_MFG_JobProcess(ByVal typConnection As clsConnectionVars, _
			ByVal dtvView As DataView, _
			Optional ByVal lRow As Long = 0) _
			As cls_MFG_BOMProcess
		Dim typMFG_JobProcess As New cls_MFG_BOMProcess
		Try

			If Not dtvView Is Nothing Then
				With dtvView.Item(lRow)
					typMFG_JobProcess.ID = CLng(.Item("ID"))
					typMFG_JobProcess.BOMID = CLng(.Item("JobID"))
					typMFG_JobProcess.OtherBOMID = CLng(.Item("OtherBOMID"))
					typMFG_JobProcess.ParentID = CLng(.Item("ParentID"))
					typMFG_JobProcess.StatusID = CLng(.Item("StatusID"))
					typMFG_JobProcess.TopLevel = CLng(.Item("TopLevel"))
					typMFG_JobProcess.SortingPosition = CLng(.Item("SortingPosition"))
					typMFG_JobProcess.ProductID = CLng(.Item("ProductID"))
					typMFG_JobProcess.Quantity = CDec(.Item("Quantity"))
					typMFG_JobProcess.UnitCount = CDec(.Item("UnitCount"))
					typMFG_JobProcess.UOMID = CLng(.Item("UOMID"))
					typMFG_JobProcess.Level = CInt(.Item("Level"))
					typMFG_JobProcess.SOHQuantity = CDec(.Item("SOHQuantity"))
					typMFG_JobProcess.OtherBOMName = .Item("OtherBOMName").ToString
					' Assigned without an explicit conversion, so Visual Basic converts the value
					' to the property's type. A NULL here would throw.
					typMFG_JobProcess.DebitAssemblyOnly = .Item("DebitAssemblyOnly")
					typMFG_JobProcess.WorkCentreID = CLng(.Item("WorkCentreID"))
					typMFG_JobProcess.IsAddedProduct = CInt(.Item("IsAddedProduct"))
					typMFG_JobProcess.ReplaceProductID = CInt(.Item("ReplaceProductID"))
					typMFG_JobProcess.AppliedToSubJobID = CLng(.Item("AppliedToSubJobID"))
					typMFG_JobProcess.ExpectedBinID = CLng(.Item("ExpectedBinID"))
					typMFG_JobProcess.ExpectedQtyToPick = CDec(.Item("ExpectedQtyToPick"))
					' A NULL stock date leaves ExpectedStockDate at the value it has in a new
					' object instead of throwing, unlike the other typed columns.
					If Not IsDBNull(.Item("ExpectedStockDate")) Then _
					typMFG_JobProcess.ExpectedStockDate = CDate(.Item("ExpectedStockDate"))
					typMFG_JobProcess.ReplenIsManual = CInt(.Item("ReplenIsManual"))
					typMFG_JobProcess.ReplenishMethodID = CLng(.Item("ReplenishMethodID"))
					typMFG_JobProcess.WastagePercentApplied = CDec(.Item("WastagePercentApplied"))
					typMFG_JobProcess.SubstituteProductColourObjectID = CLng(.Item("SubstituteProductColourObjectID"))
					typMFG_JobProcess.ApplyProductGrainOrientation = CInt(.Item("ApplyProductGrainOrientation"))
					typMFG_JobProcess.BOMProcessID = CLng(.Item("BOMProcessID"))
					typMFG_JobProcess.OriginalProductID = CLng(.Item("OriginalProductID"))
					' These three come from the left-joined MFG_BOMProcess and are wrapped in
					' isnull in the SELECT, so a line without a linked BOM process gets '' and 0
					' rather than NULL.
					typMFG_JobProcess.DrawingReference = CStr(.Item("DrawingReference"))
					typMFG_JobProcess.UnitLength = CDec(.Item("UnitLength"))
					typMFG_JobProcess.UnitWidth = CDec(.Item("UnitWidth"))
					' Description is computed in the SELECT: the other BOM's name for a
					' sub-assembly line, otherwise the product code.
					typMFG_JobProcess._Description = .Item("Description").ToString
					typMFG_JobProcess._UOMCode = .Item("UOMCode").ToString
					typMFG_JobProcess._UOMDescription = .Item("UOMDescription").ToString
					typMFG_JobProcess._ProductCode = .Item("ProductCode").ToString
					typMFG_JobProcess._ProductDesc = .Item("ProductDesc").ToString
					' Val on the string form turns NULL from the left join (ToString gives "")
					' into 0, so a line whose product row is missing still loads. For example, an
					' empty value gives 0 rather than an exception.
					typMFG_JobProcess._ProductNonInventory = CInt(Val(.Item("NonInventoryItem").ToString))
					typMFG_JobProcess._ProductMakeItem = CInt(Val(.Item("ProductMakeItem").ToString))
					typMFG_JobProcess._OtherBOMVersion = CInt(Val(.Item("Version").ToString))
					typMFG_JobProcess._ProductWastagePercent = Val(.Item("ProductWastage").ToString)
					' Stored as the column's text. With no joined product row this is an empty
					' string.
					typMFG_JobProcess._useMFGProductGrainOrientation = .Item("useMFGProductGrainOrientation").ToString
					typMFG_JobProcess._WorkCentreCode = .Item("WorkcentreCode").ToString
					typMFG_JobProcess._WorkCentreDescription = .Item("WorkCentreDescription").ToString
				End With
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try
		Return typMFG_JobProcess
	End Function

	''' <summary>
	''' Runs the statement from GetSQL_Update_MFG_JobProcess and returns the connector's result. If
	''' building or running it throws, bIsOk keeps its default False. A failed execute is reported
	''' with the connector's last error.
	''' </summary>
	Public Function UpdateMFG_JobProcess(ByVal typMFG_JobProcess As cls_MFG_BOMProcess) As Boolean
		Dim bIsOk As Boolean
		Dim bReplaceProduct As Boolean = False
		Try
			Dim strSQL As String
			strSQL = ""
			strSQL = GetSQL_Update_MFG_JobProcess(typMFG_JobProcess)
			bIsOk = _dbcConnector.ExecSQL(strSQL)
			If Not bIsOk Then
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		If typMFG_JobProcess.Quantity < 0 And bReplaceProduct Then
			UpdateMFG_JobReplaceProductID(typMFG_JobProcess)
		End If
		Return bIsOk
	End Function

	''' <summary>
	''' Runs the INSERT from GetSQL_Insert_MFG_JobProcess. Because that builder may set
	''' OriginalProductID, the caller's object can change even when the insert fails. Returns True
	''' only when ExecSQL succeeds.
	''' </summary>
	Public Function InsertMFG_JobProcess(ByVal typMFG_JobProcess As cls_MFG_BOMProcess) As Boolean
		Dim bIsOk As Boolean = False
		Dim bReplaceProduct As Boolean = False
		Try
			Dim strSQL As String
			strSQL = ""
			strSQL = GetSQL_Insert_MFG_JobProcess(typMFG_JobProcess)

			If _dbcConnector.ExecSQL(strSQL) Then
				bIsOk = True
			Else
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		If typMFG_JobProcess.Quantity < 0 And bReplaceProduct Then
			UpdateMFG_JobReplaceProductID(typMFG_JobProcess)
		End If
		Return bIsOk
	End Function

	''' <summary>
	''' Builds an INSERT for 28 columns and leaves ID for the database to assign. The column list
	''' and the VALUES list must stay in the same order, one value per column. Decimals use the
	''' invariant culture so 2.5 is written as 2.5, not "2,5", which would split into two values.
	''' Text and the date go through the connector's Str2SQL and Date2SQL.
	''' </summary>
	Public Function GetSQL_Insert_MFG_JobProcess(ByVal typMFG_JobProcess As cls_MFG_BOMProcess) As String
		Dim strSQL As String = ""
		Try
			With typMFG_JobProcess
				' Changes the caller's object: a line with no recorded original product takes its
				' current ProductID. Later substitution code can then match the line by
				' OriginalProductID after ProductID has changed.
				If .OriginalProductID = 0 Then
					.OriginalProductID = .ProductID
				End If
			End With
			With typMFG_JobProcess

				strSQL = " INSERT INTO [MFG_JobProcess] "
				strSQL = strSQL & " ( "
				strSQL = strSQL & "  [JobID] "
				strSQL = strSQL & ", [OtherBOMID] "
				strSQL = strSQL & ", [ParentID] "
				strSQL = strSQL & ", [StatusID] "
				strSQL = strSQL & ", [TopLevel] "
				strSQL = strSQL & ", [SortingPosition] "
				strSQL = strSQL & ", [ProductID] "
				strSQL = strSQL & ", [Quantity] "
				strSQL = strSQL & ", [UnitCount] "
				strSQL = strSQL & ", [UOMID] "
				strSQL = strSQL & ", [Level] "
				strSQL = strSQL & ", [SOHQuantity] "
				strSQL = strSQL & ", [OtherBOMName] "
				strSQL = strSQL & ", [DebitAssemblyOnly] "
				strSQL = strSQL & ", [WorkCentreID] "
				strSQL = strSQL & ", [IsAddedProduct] "
				strSQL = strSQL & ", [ReplaceProductID] "
				strSQL = strSQL & ", [AppliedToSubJobID] "
				strSQL = strSQL & ", [ExpectedBinID] "
				strSQL = strSQL & ", [ExpectedQtyToPick] "
				strSQL = strSQL & ", [ExpectedStockDate] "
				strSQL = strSQL & ", [ReplenIsManual] "
				strSQL = strSQL & ", [ReplenishMethodID] "
				strSQL = strSQL & ", [WastagePercentApplied] "
				strSQL = strSQL & ", [OriginalProductID] "
				strSQL = strSQL & ", [SubstituteProductColourObjectID] "
				strSQL = strSQL & ", [ApplyProductGrainOrientation] "
				strSQL = strSQL & ", [BOMProcessID] "
				strSQL = strSQL & " ) "
				strSQL = strSQL & " VALUES "
				strSQL = strSQL & " ( "
				' BOMID holds the job's ID and is written to JobID, the same mapping
				' Populate_MFG_JobProcess reads back.
				strSQL = strSQL & "  " & .BOMID
				strSQL = strSQL & ", " & .OtherBOMID
				strSQL = strSQL & ", " & .ParentID
				strSQL = strSQL & ", " & .StatusID
				strSQL = strSQL & ", " & .TopLevel
				strSQL = strSQL & ", " & .SortingPosition
				strSQL = strSQL & ", " & .ProductID
				strSQL = strSQL & ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", " & .UnitCount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", " & .UOMID
				strSQL = strSQL & ", " & .Level
				strSQL = strSQL & ", " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.OtherBOMName)
				strSQL = strSQL & ", " & .DebitAssemblyOnly
				strSQL = strSQL & ", " & .WorkCentreID
				strSQL = strSQL & ", " & .IsAddedProduct
				strSQL = strSQL & ", " & .ReplaceProductID
				strSQL = strSQL & ", " & .AppliedToSubJobID
				strSQL = strSQL & ", " & .ExpectedBinID
				strSQL = strSQL & ", " & .ExpectedQtyToPick.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", " & _dbcConnector.Date2SQL(.ExpectedStockDate)
				strSQL = strSQL & ", " & .ReplenIsManual
				strSQL = strSQL & ", " & .ReplenishMethodID
				strSQL = strSQL & ", " & .WastagePercentApplied.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", " & .OriginalProductID
				strSQL = strSQL & ", " & .SubstituteProductColourObjectID
				strSQL = strSQL & ", " & .ApplyProductGrainOrientation
				strSQL = strSQL & ", " & .BOMProcessID
				strSQL = strSQL & " ) "

			End With
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Builds an UPDATE keyed by the object's ID. OriginalProductID,
	''' SubstituteProductColourObjectID and BOMProcessID are not in the SET list, so this update
	''' leaves their stored values as they are. Decimals are written with the invariant culture, as
	''' in the insert builder.
	''' </summary>
	Public Function GetSQL_Update_MFG_JobProcess(ByVal typMFG_JobProcess As cls_MFG_BOMProcess) As String
		Dim strSQL As String
		strSQL = ""
		Try
			With typMFG_JobProcess
				strSQL = " UPDATE [MFG_JobProcess] "
				strSQL = strSQL & " SET "
				strSQL = strSQL & "  [JobID] = " & .BOMID
				strSQL = strSQL & ", [OtherBOMID] = " & .OtherBOMID
				strSQL = strSQL & ", [ParentID] = " & .ParentID
				strSQL = strSQL & ", [StatusID] = " & .StatusID
				strSQL = strSQL & ", [TopLevel] = " & .TopLevel
				strSQL = strSQL & ", [SortingPosition] = " & .SortingPosition
				strSQL = strSQL & ", [ProductID] = " & .ProductID
				strSQL = strSQL & ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", [UnitCount] = " & .UnitCount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", [UOMID] = " & .UOMID
				strSQL = strSQL & ", [Level] = " & .Level
				strSQL = strSQL & ", [SOHQuantity] = " & .SOHQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", [OtherBOMName] = " & _dbcConnector.Str2SQL(.OtherBOMName)
				strSQL = strSQL & ", [DebitAssemblyOnly] = " & .DebitAssemblyOnly
				strSQL = strSQL & ", [WorkCentreID] = " & .WorkCentreID
				strSQL = strSQL & ", [IsAddedProduct] = " & .IsAddedProduct
				strSQL = strSQL & ", [ReplaceProductID] = " & .ReplaceProductID
				strSQL = strSQL & ", [AppliedToSubJobID] = " & .AppliedToSubJobID
				strSQL = strSQL & ", [ExpectedBinID] = " & .ExpectedBinID
				strSQL = strSQL & ", [ExpectedQtyToPick] = " & .ExpectedQtyToPick.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", [ExpectedStockDate] = " & _dbcConnector.Date2SQL(.ExpectedStockDate)
				strSQL = strSQL & ", [ReplenIsManual] = " & .ReplenIsManual
				strSQL = strSQL & ", [ReplenishMethodID] = " & .ReplenishMethodID
				strSQL = strSQL & ", [WastagePercentApplied] = " & .WastagePercentApplied.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL = strSQL & ", [ApplyProductGrainOrientation] = " & .ApplyProductGrainOrientation
				strSQL = strSQL & " WHERE "
				strSQL = strSQL & " [ID] "
				strSQL = strSQL & " = "
				strSQL = strSQL & .ID
			End With
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Builds a DELETE for the single row whose ID matches the object's ID. It only returns the
	''' text and does not execute it.
	''' </summary>
	Public Function GetSQL_Delete_MFG_JobProcess(ByVal typMFG_JobProcess As cls_MFG_BOMProcess) As String
		Dim strSQL As String
		strSQL = ""
		Try
			strSQL = " DELETE [MFG_JobProcess] "
			strSQL = strSQL & " WHERE "
			strSQL = strSQL & " [ID] = " & typMFG_JobProcess.ID
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function


	''' <summary>
	''' Shared SELECT used by every reader here. sCondition is appended as-is after the last join,
	''' so it must supply its own WHERE and any ORDER BY. Each join is a LEFT JOIN, so a line with
	''' no matching product, UOM, other BOM, work centre or BOM process is still returned, with
	''' NULLs in the joined columns.
	''' </summary>
	Shared Function GetSQL_MFG_JobProcess(ByVal typConnection As clsConnectionVars, ByVal sCondition As String) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL = sSQL & "  [MFG_JobProcess].[ID] "
			sSQL = sSQL & ", [MFG_JobProcess].[JobID] "
			sSQL = sSQL & ", [MFG_JobProcess].[OtherBOMID] "
			sSQL = sSQL & ", [MFG_JobProcess].[ParentID] "
			sSQL = sSQL & ", [MFG_JobProcess].[StatusID] "
			sSQL = sSQL & ", [MFG_JobProcess].[TopLevel] "
			sSQL = sSQL & ", [MFG_JobProcess].[SortingPosition] "
			sSQL = sSQL & ", [MFG_JobProcess].[ProductID] "
			sSQL = sSQL & ", [MFG_JobProcess].[Quantity] "
			sSQL = sSQL & ", [MFG_JobProcess].[UnitCount] "
			sSQL = sSQL & ", [MFG_JobProcess].[UOMID] "
			sSQL = sSQL & ", [MFG_JobProcess].[Level] "
			sSQL = sSQL & ", [MFG_JobProcess].[SOHQuantity] "
			sSQL = sSQL & ", [MFG_JobProcess].[OtherBOMName] "
			sSQL = sSQL & ", [MFG_JobProcess].[DebitAssemblyOnly] "
			sSQL = sSQL & ", [MFG_JobProcess].[WorkCentreID] "
			sSQL = sSQL & ", [MFG_JobProcess].[IsAddedProduct] "
			sSQL = sSQL & ", [MFG_JobProcess].[ReplaceProductID] "
			sSQL = sSQL & ", [MFG_JobProcess].[AppliedToSubJobID] "
			sSQL = sSQL & ", [MFG_JobProcess].[ExpectedBinID] "
			sSQL = sSQL & ", [MFG_JobProcess].[ExpectedQtyToPick] "
			sSQL = sSQL & ", [MFG_JobProcess].[ExpectedStockDate] "
			sSQL = sSQL & ", [MFG_JobProcess].[ReplenIsManual] "
			sSQL = sSQL & ", [MFG_JobProcess].[ReplenishMethodID] "
			sSQL = sSQL & ", [MFG_JobProcess].[WastagePercentApplied] "
			sSQL = sSQL & ", [MFG_JobProcess].[SubstituteProductColourObjectID] "
			sSQL = sSQL & ", [MFG_JobProcess].[ApplyProductGrainOrientation] "
			sSQL = sSQL & ", [MFG_JobProcess].[BOMProcessID] "
			' OriginalProductID falls back to ProductID when it is 0 or less. For example, a line
			' with ProductID 120 and OriginalProductID 0 reads back with 120 in both.
			sSQL = sSQL & ", CASE WHEN MFG_JobProcess.OriginalProductID > 0 THEN"
			sSQL = sSQL & " [MFG_JobProcess].[OriginalProductID] "
			sSQL = sSQL & "ELSE"
			sSQL = sSQL & " [MFG_JobProcess].[ProductID] "
			sSQL = sSQL & "END AS OriginalProductID "
			sSQL = sSQL & ", CASE WHEN MFG_JobProcess.OtherBOMID > 0 THEN"
			sSQL = sSQL & "   [MFG_JobProcess].[OtherBOMName] "
			sSQL = sSQL & "ELSE"
			sSQL = sSQL & "   Product.Code "
			sSQL = sSQL & "END AS Description "
			' Version is taken from the referenced BOM only for sub-assembly lines; every other
			' line reports 0.
			sSQL = sSQL & ", CASE WHEN MFG_JobProcess.OtherBOMID > 0 THEN "
			sSQL = sSQL & "   OtherBOM.Version "
			sSQL = sSQL & "  ELSE "
			sSQL = sSQL & "   0 "
			sSQL = sSQL & "END AS Version "
			sSQL = sSQL & ", isnull(BOMProc.DrawingReference, '') as DrawingReference"
			sSQL = sSQL & ", isnull(BOMProc.UnitLength, 0)  as UnitLength "
			sSQL = sSQL & ", isnull(BOMProc.UnitWidth, 0)  as UnitWidth "
			sSQL = sSQL & ", Product.Code AS ProductCode"
			sSQL = sSQL & ", Product.LongDescription AS ProductDesc "
			sSQL = sSQL & ", Product.NonInventoryItem "
			sSQL = sSQL & ", Product.MakeItem AS ProductMakeItem"
			sSQL = sSQL & ", Product.Wastage AS ProductWastage"
			sSQL = sSQL & ", P_UOM.Code AS UOMCode "
			sSQL = sSQL & ", P_UOM.Description AS UOMDescription "
			sSQL = sSQL & ", Product.useMFGProductGrainOrientation "
			sSQL = sSQL & ", isnull(WC.Code, '') AS WorkCentreCode"
			sSQL = sSQL & ", isnull(WC.Description, '')  AS WorkCentreDescription"
			' Constant 0 in every row. Populate_MFG_JobProcess does not read it; it reaches
			' callers only through the raw view.
			sSQL = sSQL & ", 0 AS IsProcessed "

			sSQL = sSQL & " FROM [MFG_JobProcess] "
			sSQL = sSQL & " LEFT JOIN Product ON Product.ID = MFG_JobProcess.ProductID "
			sSQL = sSQL & " LEFT JOIN Param AS P_UOM ON P_UOM.ID = MFG_JobProcess.UOMID "
			sSQL = sSQL & " LEFT JOIN [MFG_BOM] AS OtherBom ON OtherBom.ID = MFG_JobProcess.OtherBomID "
			sSQL = sSQL & " LEFT JOIN MFG_WorkCentre AS WC ON WC.ID = MFG_JobProcess.WorkCentreID "
			sSQL = sSQL & " LEFT JOIN MFG_BOMProcess AS BOMProc ON BOMProc.ID = MFG_JobProcess.BOMProcessID "
			sSQL = sSQL & sCondition

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Loads one line by ID through the shared SELECT. When nothing matches, the new empty object
	''' is returned rather than Nothing.
	''' </summary>
	Public Function GetMFG_JobProcess(ByVal lMFG_JobProcessID As Long) As cls_MFG_BOMProcess
		Dim sSQL As String = ""
		Dim sCondition As String = ""
		Dim typMFG_JobProcess As New cls_MFG_BOMProcess
		Try
			sCondition = " WHERE [MFG_JobProcess].[ID] = " & lMFG_JobProcessID
			sSQL = GetSQL_MFG_JobProcess(_typConnectionVars, sCondition)
			Dim dstMFG_JobProcess As DataSet
			dstMFG_JobProcess = _dbcConnector.GetDataSet(sSQL)
			Dim dtvJobProcess As DataView
			If _dbcConnector.DatasetIsEmpty(dstMFG_JobProcess) = False Then
				dtvJobProcess = New DataView(dstMFG_JobProcess.Tables(0))
				typMFG_JobProcess = Populate_MFG_JobProcess(_typConnectionVars, dtvJobProcess)
			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typMFG_JobProcess
	End Function

	''' <summary>
	''' Shared form of GetMFG_JobProcess for callers that hold connection vars but no instance. It
	''' has the same empty-object result when no row matches.
	''' </summary>
	Shared Function GetMFGJobProcess(ByVal typConnection As clsConnectionVars, ByVal lJobProcessID As Long) As cls_MFG_BOMProcess
		Dim sSQL As String = ""
		Dim sCondition As String = ""
		Dim typMFG_JobProcess As New cls_MFG_BOMProcess
		Try
			sCondition = " WHERE [MFG_JobProcess].[ID] = " & lJobProcessID
			sSQL = GetSQL_MFG_JobProcess(typConnection, sCondition)
			Dim dstMFG_JobProcess As DataSet
			dstMFG_JobProcess = typConnection.dbcConnector.GetDataSet(sSQL)
			Dim dtvJobProcess As DataView
			If typConnection.dbcConnector.DatasetIsEmpty(dstMFG_JobProcess) = False Then
				dtvJobProcess = New DataView(dstMFG_JobProcess.Tables(0))
				typMFG_JobProcess = Populate_MFG_JobProcess(typConnection, dtvJobProcess)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typMFG_JobProcess
	End Function

	''' <summary>
	''' Returns the job's lines in a SortedList keyed by SortingPosition. Two lines with the same
	''' position share one key, so the later row in the query's order replaces the earlier one. A
	''' job with no lines gets the connector error reported and an empty list back.
	''' </summary>
	Public Function GetJobProcesses(ByVal lJobID As Long, ByRef lMaxPosition As Long) As SortedList
		Dim slsProcess As New SortedList
		Try
			Dim dsJobProcess As DataSet
			Dim sSQL As String = ""
			Dim iRow As Integer
			Dim sCondition As String = ""
			Dim htbDeleteProcesses As New Hashtable()
			' No leading space is needed because the shared SELECT ends its last join with a
			' space.
			sCondition = "WHERE JobID = " & lJobID
			sCondition = sCondition & " ORDER BY [SortingPosition] "
			sSQL = GetSQL_MFG_JobProcess(_typConnectionVars, sCondition)
			dsJobProcess = _dbcConnector.GetDataSet(sSQL)
			If _dbcConnector.DatasetIsEmpty(dsJobProcess) = True Then
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return slsProcess
			Else
				Dim dtvJobProcess As New DataView(dsJobProcess.Tables(0))
				Dim typJobProcess As cls_MFG_BOMProcess
				For iRow = 0 To dsJobProcess.Tables(0).Rows.Count - 1
					typJobProcess = Populate_MFG_JobProcess(_typConnectionVars, dtvJobProcess, iRow)
					' The key is the Long SortingPosition, so every key in the list has the same
					' type, which SortedList needs to compare them.
					slsProcess(typJobProcess.SortingPosition) = typJobProcess
				Next
			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return slsProcess
	End Function

	''' <summary>
	''' Same query as GetJobProcesses, but returned as a view of the raw rows in SortingPosition
	''' order. The result is Nothing when the job has no lines or the query fails.
	''' </summary>
	Public Function GetJobProcessDataView(ByVal lJobID As Long) As DataView
		Dim dtvJobProcess As DataView = Nothing
		Try
			Dim sSQL As String = ""
			Dim sCondition As String = ""
			sCondition = "WHERE JobID = " & lJobID
			sCondition = sCondition & " ORDER BY [SortingPosition] "
			sSQL = GetSQL_MFG_JobProcess(_typConnectionVars, sCondition)
			Dim dsJobProcess As DataSet = _dbcConnector.GetDataSet(sSQL)
			If _dbcConnector.DatasetIsEmpty(dsJobProcess) = True Then
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			Else
				dtvJobProcess = New DataView(dsJobProcess.Tables(0))
			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dtvJobProcess
	End Function

	''' <summary>
	''' Totals SOHQuantity per product, UOM and referenced BOM for a job's component lines, ordered
	''' by ProcessCode. IsMakeItem is 1 for sub-assembly lines. An empty result is reported but
	''' still returned as the DataSet; Nothing comes back only after an exception.
	''' </summary>
	Public Function GetJobProcessSummary(ByVal lJobID As Long) As DataSet
		Try
			Dim strSQL As String = ""
			strSQL = "SELECT "
			strSQL = strSQL & "  [MFG_JobProcess].[ProductID] "
			strSQL = strSQL & ", [MFG_JobProcess].[UOMID] "
			strSQL = strSQL & ", SUM([MFG_JobProcess].[SOHQuantity]) AS SOHQuantity "
			strSQL = strSQL & ", CASE WHEN MFG_JobProcess.OtherBOMID > 0 THEN"
			strSQL = strSQL & "      [MFG_JobProcess].[OtherBOMName] "
			strSQL = strSQL & "  ELSE"
			strSQL = strSQL & "      Product.Code "
			strSQL = strSQL & "  END AS ProcessCode "
			strSQL = strSQL & "  , CASE when MFG_JobProcess.OtherBomID > 0 then"
			strSQL = strSQL & "      1 "
			strSQL = strSQL & "  ELSE "
			strSQL = strSQL & "      0 "
			strSQL = strSQL & "  END AS IsMakeItem "
			strSQL = strSQL & ", Product.Code AS ProductCode"
			strSQL = strSQL & ", Product.LongDescription AS ProductDesc "
			strSQL = strSQL & ", Product.Wastage AS ProductWastage"
			strSQL = strSQL & ", P_UOM.Code AS UOMCode "
			strSQL = strSQL & ", P_UOM.Description AS UOMDescription "
			strSQL = strSQL & " FROM [MFG_JobProcess] "
			strSQL = strSQL & " LEFT JOIN Product ON Product.ID = MFG_JobProcess.ProductID "
			strSQL = strSQL & " LEFT JOIN Param AS P_UOM ON P_UOM.ID = MFG_JobProcess.UOMID "
			' TopLevel = 0 leaves out the finished-good line, and the SOHQuantity filter drops
			' lines that need no stock.
			strSQL = strSQL & " WHERE MFG_JobProcess.JobID = " & lJobID & " AND TopLevel = 0 "
			strSQL = strSQL & " AND MFG_JobProcess.SOHQuantity <> 0 "
			' OtherBOMID is grouped on so that a sub-assembly and a plain product with the same
			' ProductID stay separate rows.
			strSQL = strSQL & " GROUP BY MFG_JobProcess.ProductID, MFG_JobProcess.UOMID, MFG_JobProcess.OtherBOMID "
			strSQL = strSQL & ", MFG_JobProcess.OtherBOMName, Product.Code, Product.LongDescription "
			strSQL = strSQL & ", P_UOM.Code, P_UOM.Description, Product.Wastage"

			strSQL = strSQL & " ORDER BY ProcessCode "
			Dim dsJobProcess As DataSet
			dsJobProcess = _dbcConnector.GetDataSet(strSQL)
			If _dbcConnector.DatasetIsEmpty(dsJobProcess) = True Then
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
			Return dsJobProcess
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Writes into ReplaceProductID the ProductID of the first child line, by ID, that has a
	''' negative Quantity. A sub-assembly line (OtherBOMID &gt; 0) is the parent itself; any other
	''' line uses its ParentID, and a line with no parent returns True without writing.
	''' </summary>
	Public Function UpdateMFG_JobReplaceProductID(ByVal typMFG_JobProcess As cls_MFG_BOMProcess) As Boolean

		Dim bOnlyCommitQtyIfEnoughSoh As Int32 = 0
		If bOnlyCommitQtyIfEnoughSoh = 0 Then Return True
		Dim bReplaceProduct As Boolean = False
		Dim lReplaceProductID As Long = 0
		Dim lProcessID As Long = 0
		Dim strSQL As String = ""
		Try
			If typMFG_JobProcess.OtherBOMID > 0 Then
				lProcessID = typMFG_JobProcess.ID
			Else
				lProcessID = typMFG_JobProcess.ParentID
				If typMFG_JobProcess.ParentID > 0 Then
					'OK so, still Process
				Else
					Return True
				End If
			End If

			If lProcessID <= 0 Then Return True
			' TOP 1 with ORDER BY ID picks the oldest negative child. For example, if children 40
			' and 42 both have negative quantities, child 40's product is used.
			strSQL = "SELECT TOP 1 ProductID FROM MFG_JobProcess WHERE Quantity < 0 AND ParentID = " & lProcessID
			strSQL = strSQL & " Order by ID"
			Dim dstIssue As DataSet = _dbcConnector.GetDataSet(strSQL)
			If Not dstIssue Is Nothing Then
				lReplaceProductID = CLng(dstIssue.Tables(0).Rows(0).Item(0))
			End If

			strSQL = "Update MFG_JobProcess SET ReplaceProductID = " & lReplaceProductID
			strSQL = strSQL & " WHERE ID = " & lProcessID
			If Not _dbcConnector.ExecSQL(strSQL) Then
				_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
			' The return value is True only when a replacement product above 0 was found and
			' written.
			If lReplaceProductID > 0 Then bReplaceProduct = True

		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try
		Return bReplaceProduct
	End Function

	''' <summary>
	''' Moves a job line to a substitute product. It makes sure the substitute has a WMS_ProdWH row
	''' in the target warehouse, updates the line and, for a top-level line, the job's product. It
	''' moves the line's on-order or committed quantity from the old product to the substitute
	''' unless bDoNotUpdateCommitments is set. It then renames matching job operations. Returns
	''' False as soon as any statement fails.
	''' </summary>
	Shared Function UpdateMFG_JobSubstituteProductID(ByVal typConnection As clsConnectionVars, _
			ByVal typMFG_JobProcess As cls_MFG_BOMProcess, _
			ByVal lSubstituteProductID As Long, _
			Optional ByVal bWithinTransaction As Boolean = True, _
			Optional ByVal bDoNotUpdateCommitments As Boolean = False) As Boolean
		Dim bIsOk As Boolean
		Dim strSQL As String = ""
		' The Forecast status ID is read from the MFG_JOB_STATUS parameters so it can be compared
		' with the job's StatusID.
		Dim lOnJobStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Forecast, _
															ReturnTypes.NumField1, False)
		Dim bOnJobStatus As Boolean = False
		Dim dQty As Decimal = 0
		Dim lWarehouseID As Long = 0
		' New WMS_ProdWH rows created below get PrincipalId -1.
		Dim lSupplierPrincipalID As Long = -1
		Dim typSubstituteProd As New cls_Product

		Dim lOriginalProductID As Long = 0
		Try
			' The substitute's LongDescription is copied onto the job operations at the end.
			typSubstituteProd = clsProduct.GetProduct(typConnection, lSubstituteProductID, False, True)
			lOriginalProductID = typMFG_JobProcess.ProductID
			Dim lJobID As Long = typMFG_JobProcess.BOMID

			Dim typJob As New cls_MFG_Job
			typJob = clsMFGJob.GetMFGJob(typConnection, lJobID, False, False)
			' A job that cannot be loaded comes back with ID 0, and the method stops before any
			' write.
			If typJob.ID = 0 Then Return False
			' A Forecast job's quantities sit in the forecast columns (Fcst...), where its commit
			' and rollback in clsMFGJob put them, so they are moved there instead of the firm MFG
			' columns.
			If typJob.StatusID = lOnJobStatusID Then
				bOnJobStatus = True
			End If
			' Each warehouse fills in for the other when it is 0, so a job with only one of them
			' set uses that warehouse for both finished goods and components.
			If typJob.FGWarehouseID = 0 Then typJob.FGWarehouseID = typJob.WarehouseID
			If typJob.WarehouseID = 0 Then typJob.WarehouseID = typJob.FGWarehouseID

			'FG = Finished Good. If product is FG then it is an output product. 
			'Component = a product in a BOM. might require committing stock, (Product or Ingredient).
			' Commit against warehouseid

			If typMFG_JobProcess.TopLevel = 1 Then
				' The finished-good line's quantity is the job's whole outstanding quantity,
				' booked in the FG warehouse.
				lWarehouseID = typJob.FGWarehouseID
				dQty = typJob.OutstandingQuantity
			Else
				lWarehouseID = typJob.WarehouseID
				' SOHQuantity is per unit made. For example, 2.5 per unit with 40 outstanding
				' moves 100 from the old product to the substitute.
				dQty = typMFG_JobProcess.SOHQuantity * typJob.OutstandingQuantity
			End If
			' Creating the row first means the later "+ dQty" UPDATE has a row to match. Without
			' it, the increase would update nothing and the moved quantity would be lost.
			strSQL = " IF NOT EXISTS( SELECT ID FROM WMS_ProdWH WHERE ProductID = " & lSubstituteProductID & " AND WarehouseID = " & lWarehouseID & ")" & vbCrLf
			strSQL = strSQL & " BEGIN " & vbCrLf
			strSQL = strSQL & " INSERT Into WMS_ProdWH (PrincipalId, ProductID, WarehouseID )" & vbCrLf
			strSQL = strSQL & " VALUES(" & lSupplierPrincipalID & "," & lSubstituteProductID & ", " & lWarehouseID & ")" & vbCrLf
			strSQL = strSQL & " END " & vbCrLf
			bIsOk = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not bIsOk Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return False
			End If

			strSQL = ""
			' The job's product changes only while it still equals the line's original product. A
			' job whose product already differs keeps it.
			If typMFG_JobProcess.TopLevel = 1 Then
				strSQL = strSQL & "UPDATE MFG_Job Set ProductID = " & lSubstituteProductID
				strSQL = strSQL & " WHERE ID = " & lJobID & vbCrLf
				strSQL = strSQL & " AND ProductID = " & lOriginalProductID & vbCrLf
			End If

			' These statements are joined into one batch with line breaks and run by a single
			' ExecSQL call.
			strSQL = strSQL & "Update MFG_JobProcess SET ProductID = " & lSubstituteProductID
			strSQL = strSQL & ", SubstituteProductColourObjectID = " & typMFG_JobProcess.SubstituteProductColourObjectID
			strSQL = strSQL & " WHERE ID = " & typMFG_JobProcess.ID & vbCrLf

			' The decrease matches typMFG_JobProcess.ProductID, which is still the original
			' product because only the database rows were changed. The increase matches the
			' substitute, and both use the same dQty, so the total across the two products stays
			' the same.
			If Not bDoNotUpdateCommitments Then
				'Move the Commitment to the new product
				strSQL = strSQL & " UPDATE WMS_ProdWH " & vbCrLf

				' Finished-good lines carry on-order quantity, and component lines carry committed
				' quantity. Each has a forecast column that is chosen when the job is in Forecast
				' status.
				If typMFG_JobProcess.TopLevel = 1 Then
					If bOnJobStatus Then
						strSQL = strSQL & " SET FcstMfgOnOrderQty = FcstMfgOnOrderQty - " & dQty
					Else
						strSQL = strSQL & " SET MFGOnOrderQty = MFGOnOrderQty - " & dQty
					End If
				Else
					If bOnJobStatus Then
						strSQL = strSQL & " SET FcstMFGCommittedQty  = FcstMFGCommittedQty - " & dQty & vbCrLf
					Else
						strSQL = strSQL & " SET MFGCommittedQty  = MFGCommittedQty - " & dQty & vbCrLf
					End If
				End If

				strSQL = strSQL & " WHERE WMS_ProdWH.WarehouseID = " & lWarehouseID
				strSQL = strSQL & " AND WMS_ProdWH.ProductID = " & typMFG_JobProcess.ProductID & vbCrLf

				strSQL = strSQL & " UPDATE WMS_ProdWH " & vbCrLf
				If typMFG_JobProcess.TopLevel = 1 Then
					If bOnJobStatus Then
						strSQL = strSQL & " SET FcstMfgOnOrderQty = FcstMfgOnOrderQty + " & dQty
					Else
						strSQL = strSQL & " SET MFGOnOrderQty = MFGOnOrderQty + " & dQty
					End If
				Else
					If bOnJobStatus Then
						strSQL = strSQL & " SET FcstMFGCommittedQty  = FcstMFGCommittedQty + " & dQty & vbCrLf
					Else
						strSQL = strSQL & " SET MFGCommittedQty  = MFGCommittedQty + " & dQty & vbCrLf
					End If
				End If
				strSQL = strSQL & " WHERE WMS_ProdWH.WarehouseID = " & lWarehouseID
				strSQL = strSQL & " AND WMS_ProdWH.ProductID = " & lSubstituteProductID & vbCrLf
			End If

			bIsOk = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not bIsOk Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return False
			End If


			' Operations match on either the current or the original product. This also catches
			' operations that an earlier substitution already moved off the original.
			strSQL = "Update MFG_JobOperation SET ProductID = " & lSubstituteProductID
			strSQL = strSQL & ", ProductDesc = " & typConnection.dbcConnector.Str2SQL(typSubstituteProd.LongDescription)
			strSQL = strSQL & " WHERE JobID = " & lJobID
			strSQL = strSQL & " AND (ProductID = " & lOriginalProductID & " OR OriginalProductID = " & lOriginalProductID & ")"
			bIsOk = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not bIsOk Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return False
			End If

			Return True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try
		' Reached only through the Catch. It returns the result of the last ExecSQL that ran, or
		' False if the exception came before any of them.
		Return bIsOk
	End Function

	''' <summary>
	''' For each open component line matching the filters, this sets ExpectedBinID,
	''' ExpectedQtyToPick, ReplenIsManual, ExpectedStockDate and ReplenishMethodID. Bin and
	''' replenishment values are carried over from the previous row while product and location stay
	''' the same, so the row order in the query matters. Each update runs with its own
	''' ExecTransaction; the first failure returns False and leaves earlier lines updated.
	''' </summary>
	Public Function UpdateMFG_JobProcessBinID(ByVal lJobID As Long, _
			ByVal typConnection As clsConnectionVars, _
			Optional ByVal lProductID As Long = 0, _
			Optional ByVal lWarehouseID As Long = 0, _
			Optional ByVal lWorkCentreID As Long = 0, _
			Optional ByVal lProdReportGroupID As Long = 0) _
			As Boolean
		Try
			Dim strSQL As String = ""
			Dim lMFG_JobProcessID As Long = 0
			Dim lSumProductID As Long = 0
			Dim lSumWarehouseID As Long = 0
			Dim lSumWorkCentreID As Long = 0
			Dim lBinLocationID As Long = 0
			Dim lSumBinLocationID As Long = 0
			Dim lBinReplenMethodID As Long = 0
			Dim dReplenLeadTime As Decimal = 0
			Dim dReplenAdjustmentQty As Decimal = 0
			Dim dIntervalSize As Decimal = 0
			Dim bIsFixedInterval As Boolean = True
			Dim iRow As Int32 = 0
			Dim dstBinList, dstPickQty As DataSet
			Dim lProcessWorkCentreID As Long = 0
			Dim lProcessParentWorkCentreID As Long = 0
			Dim lJobWorkCentreID As Long = 0
			Dim dJobQty As Decimal = 0
			Dim dJobQtyRequired As Decimal = 0
			Dim dTotalJobQty As Decimal = 0
			Dim lTotalJobID As Long = 0
			Dim lTotalProductID As Long = 0
			Dim dPickQty As Decimal = 0
			Dim dteProdExpectedStockDate As Date
			Dim typProdWarehouseBin As New cls_WMS_ProdWHBinRange

			' Cancelled and Issued jobs are skipped in the recalculation and have their pick
			' quantities cleared. The On_Job status ID is looked up here but not read anywhere
			' below.
			Dim lCancelledStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Cancelled, _
																ReturnTypes.NumField1, False)
			Dim lIssuedStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", _
																ICS_Enums.MFG_JOB_STATUS.Issued, _
																ReturnTypes.NumField1, False)
			Dim lOnJobStatusID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", _
																ICS_Enums.MFG_JOB_STATUS.On_Job, _
																ReturnTypes.NumField1, False)

			' At least one filter must be given; with none the method returns False without
			' touching any data.
			If lJobID = 0 And lProductID = 0 And lWarehouseID = 0 And lWorkCentreID = 0 Then
				Return False
			End If
			'Reset All Jobs to ExpectedQtyToPick = 0
			strSQL = "Update MFG_JobProcess SET ExpectedQtyToPick = 0"
			strSQL = strSQL & " FROM MFG_JobProcess "
			strSQL = strSQL & " INNER JOIN MFG_Job ON MFG_Job.ID = MFG_JobProcess.JobID"
			strSQL = strSQL & " WHERE ExpectedQtyToPick <> 0 "
			' Only lines of cancelled or issued jobs are cleared. Without a job filter this covers
			' every such job, whatever product, warehouse or work centre filter was passed.
			strSQL = strSQL & " AND (MFG_Job.StatusID = " & lCancelledStatusID & " OR MFG_Job.StatusID = " & lIssuedStatusID & ")"
			If lJobID > 0 Then strSQL = strSQL & " AND JobID = " & lJobID
			If Not _dbcConnector.ExecTransaction(strSQL) Then
				Return False
			End If

			' Picks component lines that still need stock and are not applied to a sub job, and
			' whose parent is not debit-assembly-only. Under a sub-assembly parent, only
			' debit-assembly-only lines qualify; under a plain parent, every line does. The inner
			' join on the parent drops lines with no parent row.
			strSQL = "SELECT PRC.ID, PRC.JOBID, PRC.ProductID, JOB.WarehouseID "
			strSQL = strSQL & ", PRC.WorkCentreID AS ProcWorkCentreID, JPR.WorkCentreID AS ParentProcWorkCentreID"
			strSQL = strSQL & ", JOB.WorkCentreID AS JobWorkCentreID "
			strSQL = strSQL & ", PRC.SOHQuantity, JOB.ScheduledStartDate, PRC.StatusID, JOB.StatusID "
			strSQL = strSQL & " FROM MFG_JobProcess PRC "
			strSQL = strSQL & " JOIN MFG_Job JOB on JOB.ID = PRC.JobID "
			strSQL = strSQL & " JOIN MFG_JobProcess JPR on JPR.ID = PRC.ParentID "
			If lProdReportGroupID > 0 Then
				strSQL = strSQL & " JOIN ProdReportGroup PRG on PRG.ProductID = PRC.ProductID "
			End If
			strSQL = strSQL & " WHERE PRC.SOHQuantity <> 0 AND PRC.AppliedToSubJobID = 0 "
			strSQL = strSQL & " AND JPR.DebitAssemblyOnly = 0  AND ((JPR.OtherBomID > 0 AND PRC.DebitAssemblyOnly = 1) OR JPR.OtherBOMID = 0) "
			strSQL = strSQL & " AND JOB.StatusID <> " & lCancelledStatusID
			strSQL = strSQL & " AND JOB.StatusID <> " & lIssuedStatusID
			If lJobID = 0 Then
				' With no job filter, only jobs scheduled to start within 40 days of today, or not
				' scheduled at all, are recalculated. The date is written as yyyy/MM/dd text.
				strSQL = strSQL & " AND (JOB.ScheduledStartDate < '" & Strings.Format(Today.AddDays(40), "yyyy/MM/dd") & "'"
				strSQL = strSQL & " OR JOB.ScheduledStartDate IS NULL )"
			End If
			If lProdReportGroupID > 0 Then
				strSQL = strSQL & " AND PRG.GroupID = " & lProdReportGroupID
			End If
			If lJobID > 0 Then
				strSQL = strSQL & " AND PRC.JobID = " & lJobID
			End If
			If lProductID > 0 Then
				strSQL = strSQL & " AND PRC.ProductID = " & lProductID
			End If
			' A work centre filter replaces the warehouse filter. It matches a line whose own,
			' parent's or job's work centre is the given one.
			If lWorkCentreID > 0 Then
				strSQL = strSQL & " AND (PRC.WorkCentreID = " & lWorkCentreID
				strSQL = strSQL & " OR JPR.WorkCentreID = " & lWorkCentreID
				strSQL = strSQL & " OR JOB.WorkCentreID = " & lWorkCentreID & " )"
			ElseIf lWarehouseID > 0 Then
				strSQL = strSQL & " AND JOB.WarehouseID = " & lWarehouseID
			End If

			' The product, job, ID order puts equal products next to each other for the bin cache.
			' It also puts each job's lines for one product next to each other for the running
			' total below.
			strSQL = strSQL & " Order by PRC.ProductID, PRC.JobID, PRC.ID "
			dstBinList = _dbcConnector.GetDataSet(strSQL)
			' An empty result is reported to the handler but still ends with a True return, since
			' nothing needed updating.
			Select Case _dbcConnector.DatasetIsEmpty(dstBinList)
				Case True
					_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
									_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case False
					For iRow = 0 To dstBinList.Tables(0).Rows.Count - 1
						lMFG_JobProcessID = CLng(dstBinList.Tables(0).Rows(iRow).Item("ID"))
						lJobID = CLng(dstBinList.Tables(0).Rows(iRow).Item("JobID"))
						lProductID = CLng(dstBinList.Tables(0).Rows(iRow).Item("ProductID"))
						lWarehouseID = CLng(dstBinList.Tables(0).Rows(iRow).Item("WarehouseID"))
						lProcessWorkCentreID = CLng(dstBinList.Tables(0).Rows(iRow).Item("ProcWorkCentreID"))
						lProcessParentWorkCentreID = CLng(dstBinList.Tables(0).Rows(iRow).Item("ParentProcWorkCentreID"))
						lJobWorkCentreID = CLng(dstBinList.Tables(0).Rows(iRow).Item("JobWorkCentreID"))
						dJobQty = CDec(dstBinList.Tables(0).Rows(iRow).Item("SOHQuantity"))
						Try
							' With no scheduled start date, the stock date is worked out back from
							' a point one year ahead.
							dteProdExpectedStockDate = Today.AddDays(365)
							If Not IsDBNull(dstBinList.Tables(0).Rows(iRow).Item("ScheduledStartDate")) Then
								dteProdExpectedStockDate = CDate(dstBinList.Tables(0).Rows(iRow).Item("ScheduledStartDate"))
							End If
						Catch ex As Exception
							dteProdExpectedStockDate = Today.AddDays(365)
						End Try

						'Now Calculate the the Product Parameters
						'For each different Assembly check the Bin
						If lProcessWorkCentreID <= 0 Then lProcessWorkCentreID = lProcessParentWorkCentreID
						' The line's work centre falls back to its parent's and then to the job's.
						If lProcessWorkCentreID <= 0 Then lProcessWorkCentreID = lJobWorkCentreID
						' The bin is looked up again only when product, work centre or warehouse
						' differs from the previous row. Otherwise lBinLocationID from that row is
						' reused.
						If Not (lSumProductID = lProductID) Or Not (lSumWorkCentreID = lProcessWorkCentreID) Or Not (lSumWarehouseID = lWarehouseID) Then
							lBinLocationID = fncGetBin(lProductID, lWarehouseID, lProcessWorkCentreID, typConnection)

							' Replenishment settings are re-read only when the product or the
							' chosen bin changes. Otherwise dIntervalSize, dReplenLeadTime,
							' dReplenAdjustmentQty and bIsFixedInterval keep their values from
							' earlier rows.
							If Not (lSumProductID = lProductID) Or Not (lSumBinLocationID = lBinLocationID) Then
								' The product's own replenish method is the default. A positive
								' method on the matching bin range replaces it.
								lBinReplenMethodID = clsProduct.GetProduct(_typConnectionVars, lProductID, False, True).ReplenishMethodID
								typProdWarehouseBin = clsProductWarehouseBinRange.GetMyBinsRange(_typConnectionVars, lProductID, lWarehouseID, lBinLocationID, -1)
								If typProdWarehouseBin.ReplenishMethodID > 0 Then lBinReplenMethodID = typProdWarehouseBin.ReplenishMethodID

								dIntervalSize = 0
								dReplenAdjustmentQty = 0
								If lBinReplenMethodID > 0 Then
									' FlagField1 = 1 on the method marks it manual, which is
									' written to ReplenIsManual as 1.
									If CDbl(clsParamVar.GetValue(_typConnectionVars, "REPLENISHMENT_METHOD", ReturnTypes.ID, _
											lBinReplenMethodID, ReturnTypes.FlagField1, False, False)) = 1 Then
										dReplenAdjustmentQty = 1
									End If
									' Only the Day interval sets this back to True, so only
									' day-based methods count operating days. Week, Month and Year
									' subtract calendar days. A product with no method keeps the
									' previous row's setting with an interval of 0, which leaves
									' the date unchanged.
									bIsFixedInterval = False
									dReplenLeadTime = CDec(clsParamVar.GetValue(_typConnectionVars, "REPLENISHMENT_METHOD", _
											ReturnTypes.ID, _
											lBinReplenMethodID, ReturnTypes.NumField2, False, False))
									' A missing or zero lead time counts as 1 interval.
									If dReplenLeadTime <= 0 Then dReplenLeadTime = 1
									Dim lRepLineID As Long = clsParamVar.GetEnum(_typConnectionVars, "REPLENISHMENT_METHOD", _
											lBinReplenMethodID, ReturnTypes.NumField1, False)
									' The method's NumField1 points at an INTERVAL parameter whose
									' own NumField1 gives the interval type.
									Select Case clsParamVar.GetEnum(typConnection, "INTERVAL", lRepLineID, ReturnTypes.NumField1, False)
										Case EnumIntervalType.Day
											bIsFixedInterval = True
											dIntervalSize = 1 * dReplenLeadTime
											' Day intervals are one less than the lead time. A
											' lead of 3 moves the date back 2 operating days, and
											' a lead of 1 leaves it unchanged.
											dIntervalSize = dIntervalSize + -1
										Case EnumIntervalType.Week
											' For example, a lead of 2 weeks gives 14 calendar
											' days.
											dIntervalSize = 7 * dReplenLeadTime
										Case EnumIntervalType.Month
											' Uses the real length of the next N months from
											' today, so a one-month lead is 28 to 31 days
											' depending on the current month. CInt rounds a
											' fractional lead.
											Dim pDuration As TimeSpan = Today.AddMonths(CInt(1 * dReplenLeadTime)).Subtract(Today)
											dIntervalSize = pDuration.Days
										Case EnumIntervalType.Year
											' A leap day is ignored, so a lead of 2 years gives
											' 730 days.
											dIntervalSize = 365 * dReplenLeadTime
										' An unknown interval type leaves dIntervalSize at 0, so
										' the stock date stays on the scheduled start.
										Case Else
									End Select

								End If

							End If
							' These remember the last product, bin, work centre and warehouse so
							' the next row can skip the lookups above.
							lSumProductID = lProductID
							lSumBinLocationID = lBinLocationID
							lSumWorkCentreID = lProcessWorkCentreID
							lSumWarehouseID = lWarehouseID
						End If
						dPickQty = 0
						' The sum covers all picks for this job and product, not just this line. A
						' NULL sum, meaning no picks, leaves dPickQty at 0.
						strSQL = "SELECT SUM(PickQty) AS PickQty FROM MFG_PickJob "
						strSQL = strSQL & " INNER JOIN MFG_PickJobLine ON MFG_PickJobLine.PickJobID = MFG_PickJob.ID "
						strSQL = strSQL & " WHERE JobID = " & lJobID & " AND ProductID = " & lProductID
						dstPickQty = _dbcConnector.GetDataSet(strSQL)
						Select Case _dbcConnector.DatasetIsEmpty(dstPickQty)
							Case True
								_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
												_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
							Case False
								If Not IsDBNull(dstPickQty.Tables(0).Rows(0).Item("PickQty")) Then
									dPickQty = CDec(dstPickQty.Tables(0).Rows(0).Item("PickQty"))
								End If
						End Select

						' dTotalJobQty is a running total over the rows of the same job and product.
						' Example: earlier rows total 6 and this line is 4, giving 10. With 7
						' picked, 3 is required, clamped between 0 and this line's 4.
						If lTotalJobID <> lJobID Or lTotalProductID <> lProductID Then
							dTotalJobQty = 0
							lTotalJobID = lJobID
							lTotalProductID = lProductID
						End If
						dTotalJobQty = dTotalJobQty + dJobQty
						dJobQtyRequired = dTotalJobQty - dPickQty
						If dJobQtyRequired < 0 Then dJobQtyRequired = 0
						If dJobQtyRequired > dJobQty Then
							dJobQtyRequired = dJobQty
						End If
						'Lets Update the Item Line
						Dim dteWarehouseDate As Date = dteProdExpectedStockDate.AddDays(dIntervalSize * -1)
						If bIsFixedInterval Then
							' Operating days are looked up for the line's resolved work
							' centre. A work centre of 0 means Monday to Friday shift days.
							dteWarehouseDate = fncAddOperatingDays(lWarehouseID, lProcessWorkCentreID, dteProdExpectedStockDate, CInt(dIntervalSize * -1))
						End If
						' The stored date is the calculated day with the time removed.
						strSQL = "Update MFG_JobProcess SET ExpectedBinID = " & lBinLocationID & ", ExpectedQtyToPick = " & dJobQtyRequired
						strSQL = strSQL & ", ReplenIsManual = " & dReplenAdjustmentQty
						strSQL = strSQL & ", ExpectedStockDate = " & _dbcConnector.Date2SQL(dteWarehouseDate.Date)
						strSQL = strSQL & ", ReplenishMethodID = " & lBinReplenMethodID
						strSQL = strSQL & " WHERE ID = " & lMFG_JobProcessID
						' Each line is committed by itself, so a failure here keeps the lines
						' already written and stops processing the rest.
						If Not _dbcConnector.ExecTransaction(strSQL) Then
							Return False
						End If
					Next
			End Select
			Return True
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
							ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Moves from dStartDate by iAddDays operating days, one day at a time in the direction of the
	''' sign. A step counts only once it lands on an operating day. For example, from a Monday with
	''' -2 under Monday to Friday shifts: Sunday and Saturday are skipped and Friday counts, then
	''' Thursday counts, so Thursday is returned. An iAddDays of 0 returns the start date unchanged.
	''' </summary>
	Private Function fncAddOperatingDays(ByVal lWarehouseID As Long, _
			ByVal lWorkCentreID As Long, _
			ByVal dStartDate As Date, _
			ByVal iAddDays As Int32) _
			As Date

		Dim dToDate As Date = dStartDate
		Try
			Dim iCount As Int32 = 0
			Dim bIsOperatingDay As Boolean = True
			Dim iIndexAdj As Int32 = 1
			If iAddDays < 0 Then iIndexAdj = -1
			While Not iAddDays = 0
				dToDate = dToDate.AddDays(iIndexAdj)
				bIsOperatingDay = fncIsOperatingDay(lWarehouseID, lWorkCentreID, dToDate)
				Do Until bIsOperatingDay
					dToDate = dToDate.AddDays(iIndexAdj)
					bIsOperatingDay = fncIsOperatingDay(lWarehouseID, lWorkCentreID, dToDate)
					' iCount totals skipped days over the whole call and is never reset. After 30
					' skips, each later step skips at most one more day and may stop on a
					' non-operating day, which ends the loop when no day is operating.
					iCount = iCount + 1
					If iCount > 30 Then
						Exit Do
					End If
				Loop
				' Moves iAddDays one step toward zero whichever way the date is travelling.
				iAddDays = iAddDays + (iIndexAdj * -1) 'reduce original
			End While
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dToDate
	End Function

	''' <summary>
	''' A day is operating when the cached weekday flag is not No and the date is not in the
	''' unavailable-date table. The cache is reloaded only when the work centre or warehouse
	''' changes. Any exception is reported and the day is then treated as operating.
	''' </summary>
	Private Function fncIsOperatingDay(ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, _
			ByVal dDate As Date) As Boolean
		Try
			Dim dsUnavailDates As DataSet
			Dim sSQL As String = ""
			Dim dtUnavail As Date
			Dim iRow As Int32 = 0

			' This reset runs on every call with work centre 0, even when the cache is current. It
			' changes nothing, because a reload for 0 never applies shift rows.
			If lWorkCentreID = 0 Then
				_typShiftDays.MondayFlag = YesNoType.Yes
				_typShiftDays.TuesdayFlag = YesNoType.Yes
				_typShiftDays.WednesdayFlag = YesNoType.Yes
				_typShiftDays.ThursdayFlag = YesNoType.Yes
				_typShiftDays.FridayFlag = YesNoType.Yes
				_typShiftDays.SaturdayFlag = YesNoType.No
				_typShiftDays.SundayFlag = YesNoType.No
			End If

			' The cache is refreshed whenever the requested work centre or warehouse differs from
			' _lWorkCentreIDDays or _lWarehouseIDDays.
			If _lWorkCentreIDDays <> lWorkCentreID Or _lWarehouseIDDays <> lWarehouseID Then
				_typShiftDays.MondayFlag = YesNoType.Yes
				_typShiftDays.TuesdayFlag = YesNoType.Yes
				_typShiftDays.WednesdayFlag = YesNoType.Yes
				_typShiftDays.ThursdayFlag = YesNoType.Yes
				_typShiftDays.FridayFlag = YesNoType.Yes
				_typShiftDays.SaturdayFlag = YesNoType.No
				_typShiftDays.SundayFlag = YesNoType.No
				' MAX merges all of the work centre's shifts into one flag per weekday.
				sSQL = "SELECT MAX(MondayFlag), MAX(TuesdayFlag), MAX(WednesdayFlag), MAX(ThursdayFlag), MAX(FridayFlag), "
				sSQL = sSQL & " MAX(SaturdayFlag), MAX(SundayFlag) "
				sSQL = sSQL & " FROM MFG_WorkCentreShift WCS "
				sSQL = sSQL & " LEFT JOIN Shift SHF ON SHF.ID  = WCS.ShiftID "
				sSQL = sSQL & " WHERE  WCS.WorkCentreID = " & lWorkCentreID
				dsUnavailDates = _dbcConnector.GetDataSet(sSQL)
				' MAX over a work centre with no shift rows still returns one row of NULLs, which
				' keeps the Monday to Friday default.
				If lWorkCentreID > 0 AndAlso _dbcConnector.DatasetIsEmpty(dsUnavailDates) = False AndAlso
					Not IsDBNull(dsUnavailDates.Tables(0).Rows(0).Item(0)) Then
					_typShiftDays.MondayFlag = dsUnavailDates.Tables(0).Rows(0).Item(0)
					_typShiftDays.TuesdayFlag = dsUnavailDates.Tables(0).Rows(0).Item(1)
					_typShiftDays.WednesdayFlag = dsUnavailDates.Tables(0).Rows(0).Item(2)
					_typShiftDays.ThursdayFlag = dsUnavailDates.Tables(0).Rows(0).Item(3)
					_typShiftDays.FridayFlag = dsUnavailDates.Tables(0).Rows(0).Item(4)
					_typShiftDays.SaturdayFlag = dsUnavailDates.Tables(0).Rows(0).Item(5)
					_typShiftDays.SundayFlag = dsUnavailDates.Tables(0).Rows(0).Item(6)
				End If
				' The previous pair's dates are dropped before the new pair's are loaded.
				_tblUnavailDates.Clear()
				iRow = 0
				' Unavailable days of type 1 are loaded if they belong to this work centre, this
				' warehouse, or neither (global). Only days within 120 days either side of today
				' are loaded, so any date outside that window counts as available.
				sSQL = "SELECT dateDayUnavail FROM UnavailableDates "
				sSQL = sSQL & " WHERE  (WorkCentreID = " & lWorkCentreID
				sSQL = sSQL & " OR WarehouseID = " & lWarehouseID
				sSQL = sSQL & " OR (WarehouseID = 0 AND WorkCentreID = 0 ))"
				sSQL = sSQL & " AND dateDayUnavail > '" & Strings.Format(Today.AddDays(-120), "yyyy/MM/dd") & "'"
				sSQL = sSQL & " AND dateDayUnavail < '" & Strings.Format(Today.AddDays(120), "yyyy/MM/dd") & "'"
				sSQL = sSQL & " AND TypeId = " & 1
				sSQL = sSQL & " Order By dateDayUnavail"
				dsUnavailDates = _dbcConnector.GetDataSet(sSQL)
				If _dbcConnector.DatasetIsEmpty(dsUnavailDates) = False Then
					For iRow = 0 To dsUnavailDates.Tables(0).Rows.Count - 1
						' Formatting to yyyy/MM/dd and back strips the time so keys compare by
						' day. The ContainsKey check skips a date listed for both the work centre
						' and the warehouse, which Hashtable.Add would reject.
						dtUnavail = CDate(Strings.Format(dsUnavailDates.Tables(0).Rows(iRow).Item(0), "yyyy/MM/dd"))
						If Not _tblUnavailDates.ContainsKey(dtUnavail) Then _tblUnavailDates.Add(dtUnavail, iRow)
					Next
				End If
				' Recording the pair only after a successful load means an exception part way
				' through forces a reload on the next call.
				_lWorkCentreIDDays = lWorkCentreID
				_lWarehouseIDDays = lWarehouseID
			End If

			Select Case dDate.DayOfWeek
				Case DayOfWeek.Monday
					If _typShiftDays.MondayFlag = No Then Return False
				Case DayOfWeek.Tuesday
					If _typShiftDays.TuesdayFlag = No Then Return False
				Case DayOfWeek.Wednesday
					If _typShiftDays.WednesdayFlag = No Then Return False
				Case DayOfWeek.Thursday
					If _typShiftDays.ThursdayFlag = No Then Return False
				Case DayOfWeek.Friday
					If _typShiftDays.FridayFlag = No Then Return False
				Case DayOfWeek.Saturday
					If _typShiftDays.SaturdayFlag = No Then Return False
				Case DayOfWeek.Sunday
					If _typShiftDays.SundayFlag = No Then Return False
			End Select
			' The requested date is normalised the same way as the stored keys so a time of day
			' cannot cause a miss.
			dtUnavail = CDate(Strings.Format(dDate, "yyyy/MM/dd"))
			If _tblUnavailDates.ContainsKey(dtUnavail) Then Return False
			Return True
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return True
	End Function

	''' <summary>
	''' Chooses a bin for a product in a warehouse, optionally limited by a work centre. If the work
	''' centre has bin ranges, or the product's warehouse record has bin ranges, it returns the
	''' first bin inside every range set that exists. Otherwise it falls back to the product
	''' warehouse's default BinLocationID. Each empty lookup is also reported to the handler before
	''' the fallback applies.
	''' </summary>
	Private Function fncGetBin(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, _
			ByVal typConnection As clsConnectionVars) As Long
		Dim bHasWorkCentreBin, bHasProdWHBin As Boolean
		Dim lBinID As Long = 0
		Try
			Dim strSQL As String = ""
			Dim dstBins As DataSet
			Dim typProductWarehouse As cls_WMS_ProdWH = _
					clsProductWarehouse.GetWMS_ProdWH(lWarehouseID, -1, lProductID, typConnection)
			If lWorkCentreID > 0 Then
				strSQL = "SELECT TOP 1 ID FROM MFG_WorkCentreBins WHERE WorkCentreID = " & lWorkCentreID
				dstBins = _dbcConnector.GetDataSet(strSQL)
				Select Case _dbcConnector.DatasetIsEmpty(dstBins)
					Case True
						_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
										_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Case False
						bHasWorkCentreBin = True
				End Select
			End If

			strSQL = "SELECT TOP 1 ID FROM WMS_ProdWHBinRange "
			strSQL = strSQL & " WHERE WMS_ProdWHBinRange.ProductWarehouseID = " & typProductWarehouse.ID
			dstBins = _dbcConnector.GetDataSet(strSQL)
			Select Case _dbcConnector.DatasetIsEmpty(dstBins)
				Case True
					_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
									_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case False
					bHasProdWHBin = True
			End Select
			If bHasProdWHBin Or bHasWorkCentreBin Then
				strSQL = "SELECT TOP 1 CurrentBin.ID AS BinLocationID FROM WMS_BinLocation AS CurrentBin" & vbCrLf
				If bHasWorkCentreBin Then
					strSQL = strSQL & " INNER JOIN (SELECT FromBin.Aisle AS FromAisle, FromBin.Bay AS FromBay, FromBin.Height AS FromHeight" & vbCrLf
					strSQL = strSQL & "       , ToBin.Aisle AS ToAisle, ToBin.Bay AS ToBay, ToBin.Height AS ToHeight, MFG_WorkCentreBins.Ranking AS WorkCentreRank" & vbCrLf
					strSQL = strSQL & "   FROM   MFG_WorkCentreBins" & vbCrLf
					strSQL = strSQL & "   INNER JOIN WMS_BinLocation AS FromBin ON FromBin.ID = MFG_WorkCentreBins.BinLocationFromID " & vbCrLf
					strSQL = strSQL & "   INNER JOIN WMS_BinLocation AS ToBin ON ToBin.ID = MFG_WorkCentreBins.BinLocationToID " & vbCrLf
					strSQL = strSQL & "   WHERE MFG_WorkCentreBins.WorkCentreID = " & lWorkCentreID & vbCrLf
					' Containment is tested per coordinate, giving a box rather than a sequence.
					' For example, a range from aisle 2 bay 1 height 1 to aisle 4 bay 5 height 3
					' holds aisle 3 bay 5 height 2 but not aisle 5 bay 1 height 1.
					strSQL = strSQL & ") AS WorkCentreBins ON WorkCentreBins.FromAisle <= CurrentBin.Aisle and WorkCentreBins.FromBay <= CurrentBin.Bay" & vbCrLf
					strSQL = strSQL & "AND WorkCentreBins.FromHeight <= CurrentBin.Height AND WorkCentreBins.ToAisle >= CurrentBin.Aisle " & vbCrLf
					strSQL = strSQL & "AND WorkCentreBins.ToBay >= CurrentBin.Bay AND WorkCentreBins.ToHeight >= CurrentBin.Height " & vbCrLf
				End If
				If bHasProdWHBin Then
					strSQL = strSQL & " INNER JOIN (SELECT FromBin.Aisle AS FromAisle, FromBin.Bay AS FromBay, FromBin.Height AS FromHeight" & vbCrLf
					strSQL = strSQL & vbTab & ", ToBin.Aisle AS ToAisle, ToBin.Bay AS ToBay, ToBin.Height AS ToHeight, WMS_ProdWHBinRange.Ranking AS ProdWHRank " & vbCrLf
					strSQL = strSQL & vbTab & "FROM WMS_ProdWHBinRange" & vbCrLf
					strSQL = strSQL & " " & vbTab & "INNER JOIN WMS_BinLocation AS FromBin ON FromBin.ID = WMS_ProdWHBinRange.BinLocationFromID" & vbCrLf
					strSQL = strSQL & " " & vbTab & "INNER JOIN WMS_BinLocation AS ToBin ON ToBin.ID = WMS_ProdWHBinRange.BinLocationToID" & vbCrLf
					strSQL = strSQL & " " & vbTab & "WHERE WMS_ProdWHBinRange.ProductWarehouseID = " & typProductWarehouse.ID & vbCrLf
					' When both range sets exist, a bin must fall inside one range from each,
					' because both joins are inner joins.
					strSQL = strSQL & " ) AS ProdWHBins ON ProdWHBins.FromAisle <= CurrentBin.Aisle and ProdWHBins.FromBay <= CurrentBin.Bay" & vbCrLf
					strSQL = strSQL & " AND ProdWHBins.FromHeight <= CurrentBin.Height AND ProdWHBins.ToAisle >= CurrentBin.Aisle " & vbCrLf
					strSQL = strSQL & " AND ProdWHBins.ToBay >= CurrentBin.Bay AND ProdWHBins.ToHeight >= CurrentBin.Height " & vbCrLf
				End If
				strSQL = strSQL & " LEFT JOIN Param AS P_AccessRating ON P_AccessRating.ID = CurrentBin.AccessRatingID "
				' Filtering on the left-joined rating also drops bins with no access rating, since
				' a NULL FlagField2 fails the comparison.
				strSQL = strSQL & " WHERE P_AccessRating.FlagField2 = 0 "
				strSQL = strSQL & " ORDER BY "
				If bHasWorkCentreBin Then
					strSQL = strSQL & " WorkCentreBins.WorkCentreRank,"
				End If
				If bHasProdWHBin Then
					strSQL = strSQL & "ProdWHBins.ProdWHRank,"
				End If
				' Ranking order is work centre rank, then product range rank, then access rating
				' NumField1, then bin code, and TOP 1 takes the first bin.
				strSQL = strSQL & " P_AccessRating.NumField1, CurrentBin.Code "
				dstBins = _dbcConnector.GetDataSet(strSQL)
				Select Case _dbcConnector.DatasetIsEmpty(dstBins)
					Case True
						_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
										_dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Case False
						lBinID = CLng(dstBins.Tables(0).Rows(0).Item("BinLocationID"))
				End Select
			End If
			' A 0 here means no range existed or no bin fitted, so the product warehouse's default
			' bin is used.
			If lBinID = 0 Then
				lBinID = typProductWarehouse.BinLocationID
			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lBinID
	End Function

	''' <summary>
	''' A product can stand in for another's colour only when it has exactly one colour object: the
	''' first set, the second and third 0. With bUpdateJobs, job lines originally on this product,
	''' or on it with no original, get that colour object ID, or 0 when not eligible. ExecSQL
	''' results are not checked, and the return value is only the eligibility.
	''' </summary>
	Shared Function CanSubstituteProductColour(ByVal typConnection As clsConnectionVars, _
			ByVal typProduct As cls_Product, _
			ByVal bUpdateJobs As Boolean) As Boolean

		Dim bCanSubstituteColour As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim lSubstituteProdColObjID As Long = 0
			If typProduct.ProductColourObjectID > 0 And typProduct.ProductColourObjectID2 = 0 And typProduct.ProductColourObjectID3 = 0 Then
				bCanSubstituteColour = True
				lSubstituteProdColObjID = typProduct.ProductColourObjectID
			End If

			If Not bUpdateJobs Then Return bCanSubstituteColour

			sSQL = "UPDATE MFG_JOBProcess SET SubstituteProductColourObjectID = " & lSubstituteProdColObjID
			sSQL = sSQL & " WHERE (OriginalProductID = " & typProduct.ID
			' OriginalProductID = 0 covers lines saved before an original product was recorded;
			' for those, the current product is the original.
			sSQL = sSQL & " OR ( OriginalProductID = 0 AND ProductID = " & typProduct.ID & "))"
			' Rows already holding the target value are left alone, so repeated calls change only
			' rows that differ.
			sSQL = sSQL & " AND SubstituteProductColourObjectID <> " & lSubstituteProdColObjID
			typConnection.dbcConnector.ExecSQL(sSQL)

			' Also fills lines that were substituted onto this product from another one, but only
			' where no colour object is set yet.
			If lSubstituteProdColObjID > 0 Then
				sSQL = "UPDATE MFG_JOBProcess SET SubstituteProductColourObjectID = " & lSubstituteProdColObjID
				sSQL = sSQL & " WHERE ProductID = " & typProduct.ID
				sSQL = sSQL & " AND SubstituteProductColourObjectID = 0 "
				typConnection.dbcConnector.ExecSQL(sSQL)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bCanSubstituteColour
	End Function

End Class
