' Builds SQL text for the MFG_JobOperation table and turns query results into cls_MFG_JobOperation
' objects. The constructor takes the handler, database connector, parameters and language
' processor from a shared clsConnectionVars. GetSQL_MFG_JobOperation builds a SELECT joined to
' work centre, product, routing operation and status data in the current language.
' GetMFGJobOperationLines runs that SELECT for one job and returns a view sorted by OperationNo,
' which PopulateOperationalLines reads row by row through Populate_MFG_JobOperation to fill the
' job's OperationLines array. The insert, update and delete builders only return statement text,
' and every method after the constructor sends exceptions to Err_Handler instead of rethrowing
' them.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Globalization

Public Class clsMFGJobOperation
    'local variable(s) to hold property value(s)
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As DBConnector.iDatabaseInterface
    ''' <summary>
    ''' The instance created here is replaced in the constructor by the one held in the connection
    ''' vars.
    ''' </summary>
    Private _prmParam As New ManageParameters.clsManageParameters

    Private _mlpProcessor As Multilingual.Processor
    Private _typConnectionVars As clsConnectionVars

#Region "Class Control"
    '---------------------------------------------------------------------------
    Public Sub New(ByVal typConnection As clsConnectionVars)
        '---------------------------------------------------------------------------
        _typConnectionVars = typConnection
        ' Every later method calls through _chlHandler or _dbcConnector, so typConnection must
        ' already have both set when it is passed in.
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters

        _mlpProcessor = typConnection.mlpProcessor
    End Sub
#End Region

    ''' <summary>
    ''' Maps one view row onto a new cls_MFG_JobOperation. On a Nothing view it returns an empty
    ''' object. On a failed conversion, such as DBNull reaching CLng or CDbl, the catch still
    ''' returns the object, filled only up to the field that failed.
    ''' </summary>
    Public Function Populate_MFG_JobOperation(ByVal dtvView As DataView, Optional ByVal lRow As Long = 0) As cls_MFG_JobOperation
        Dim MFG_JobOperation As New cls_MFG_JobOperation

        Try
            Dim drwView As DataRowView

            ' There is no exception in hand here, so the connector's last recorded error is passed
            ' to the handler instead.
            If dtvView Is Nothing Then
                _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return MFG_JobOperation
            End If

            ' lRow indexes the view in its current sort order, not the table order. Views from
            ' GetMFGJobOperationLines are sorted by OperationNo, so row 0 is the lowest operation
            ' number. CInt requires lRow to fit in an Integer.
            drwView = dtvView.Item(CInt(lRow))
            MFG_JobOperation.ID = CLng(drwView.Item("ID"))
            ' The SELECT returns OperationNo as Decimal(18,6). CInt rounds halves to even, so 10.5
            ' becomes 10 and 11.5 becomes 12.
            MFG_JobOperation.OperationNo = CInt(drwView.Item("OperationNo"))
            MFG_JobOperation.WorkCentreID = CLng(drwView.Item("WorkCentreID"))
            MFG_JobOperation.OperationDesc = drwView.Item("OperationDesc").ToString
            MFG_JobOperation.SetupHours = CDbl(drwView.Item("SetupHours"))
            MFG_JobOperation.FabricationHours = CDbl(drwView.Item("FabricationHours"))
            MFG_JobOperation.ActualSetupHours = CDbl(drwView.Item("ActualSetupHours"))
            MFG_JobOperation.ActualFabHours = CDbl(drwView.Item("ActualFabHours"))
            MFG_JobOperation.JobID = CLng(drwView.Item("JobID"))
            MFG_JobOperation.BOMNodeID = CLng(drwView.Item("BOMNodeID"))
            MFG_JobOperation.ProductID = CLng(drwView.Item("ProductID"))
            MFG_JobOperation.Quantity = CDbl(drwView.Item("Quantity"))
            MFG_JobOperation.ProductDesc = drwView.Item("ProductDesc").ToString
            MFG_JobOperation.RoutingOpID = CLng(drwView.Item("RoutingOpID"))
            MFG_JobOperation.ProcessUnitCost = CDbl(drwView.Item("ProcessUnitCost"))
            MFG_JobOperation.ProcessTotalCost = CDbl(drwView.Item("ProcessTotalCost"))

            ' A null date is skipped, so the property keeps the default value set by the new
            ' object.
            If Not IsDBNull(drwView.Item("StartDate")) Then
                MFG_JobOperation.StartDate = CDate(drwView.Item("StartDate"))
            End If

            If Not IsDBNull(drwView.Item("EndDate")) Then
                MFG_JobOperation.EndDate = CDate(drwView.Item("EndDate"))
            End If


            ' The value goes through an invariant-culture string so that Val, which only reads a
            ' leading number with a dot decimal, parses it fully. For example, 2.5 becomes "2.5"
            ' and gives 2.5, whereas a comma culture would give "2,5" and Val would stop at 2.
            ' DBNull converts to an empty string, which Val reads as 0.
            MFG_JobOperation.ActualHours = Val(Convert.ToString(drwView.Item("ActualHours"), CultureInfo.InvariantCulture))
            ' Val on the text form turns a null status into 0 instead of throwing.
            MFG_JobOperation.OperationStatusID = Val(drwView.Item("OperationStatusID").ToString)
            MFG_JobOperation.BlockText = drwView.Item("BlockText").ToString

            MFG_JobOperation.MoveTo = drwView.Item("MoveTo").ToString
            MFG_JobOperation.DrawingReference = drwView.Item("DrawingReference").ToString

            ' These two values come from the aliased multilingual code columns of
            ' GetSQL_MFG_JobOperation, so the aliases there must keep these names.
            MFG_JobOperation._OperationStatusCode = drwView.Item("OperationStatusCode").ToString
            MFG_JobOperation._WorkCentreCode = drwView.Item("WorkCentreCode").ToString

            ' The SELECT wraps Offsite in ISNULL, so an operation without a matching work centre
            ' reads as 0.
            MFG_JobOperation._Offsite = Val(drwView.Item("Offsite").ToString)

            ' Unlike the Val-based fields, these two convert directly, so a null value throws and
            ' ends the mapping in the catch.
            MFG_JobOperation.OriginalProductID = CLng(drwView.Item("OriginalProductID"))
            MFG_JobOperation.WastagePercentApplied = CDec(drwView.Item("WastagePercentApplied"))
            drwView = Nothing

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return MFG_JobOperation
    End Function

    'populate the Lines of the Job
    Public Sub PopulateOperationalLines(ByVal typMFGJob As cls_MFG_Job)
        Try
            Dim dtvJobOpLines As DataView
            Dim typJobOpLines As cls_MFG_JobOperation
            Dim Opl As Integer

            ' The returned view is sorted by OperationNo, so the array is filled in
            ' operation-number order.
            dtvJobOpLines = GetMFGJobOperationLines(typMFGJob.ID)

            If dtvJobOpLines Is Nothing Then
                ' ReDim to -1 leaves a zero-length array rather than Nothing, so callers can loop
                ' over OperationLines without a null check.
                ReDim typMFGJob.OperationLines(-1)
                Exit Sub
            End If

            ' The array is sized to the view's row count, and each slot gets a freshly mapped
            ' object. A failure inside Populate_MFG_JobOperation still fills that slot with a
            ' partly set object.
            ReDim typMFGJob.OperationLines(dtvJobOpLines.Count - 1)
            For Opl = 0 To dtvJobOpLines.Count - 1
                typJobOpLines = Populate_MFG_JobOperation(dtvJobOpLines, Opl)
                typMFGJob.OperationLines(Opl) = typJobOpLines
            Next

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function GetSQL_Insert_MFG_JobOperation(ByVal typMFG_JobOperation As cls_MFG_JobOperation) As String
        Dim sSQL As String = ""
        Try
            With typMFG_JobOperation
                ' This changes the caller's object: an OriginalProductID of 0 is replaced by
                ' ProductID before the text is built, so the stored value is never 0 when
                ' ProductID is set.
                If .OriginalProductID = 0 Then .OriginalProductID = .ProductID
                ' The column list and the VALUES list are matched by position, so a column added
                ' here must be added at the same place below.
                sSQL = " INSERT INTO [MFG_JobOperation] "
                sSQL &= " ( "
                sSQL &= "  [OperationNo] "
                sSQL &= ", [WorkCentreID] "
                sSQL &= ", [OperationDesc] "
                sSQL &= ", [SetupHours] "
                sSQL &= ", [FabricationHours] "
                sSQL &= ", [ActualSetupHours] "
                sSQL &= ", [ActualFabHours] "
                sSQL &= ", [JobID] "
                sSQL &= ", [BOMNodeID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [Quantity] "
                sSQL &= ", [ProductDesc] "
                sSQL &= ", [RoutingOpID] "
                sSQL &= ", [ProcessUnitCost] "
                sSQL &= ", [ProcessTotalCost] "
                sSQL &= ", [StartDate] "
                sSQL &= ", [EndDate] "
                sSQL &= ", [ActualHours] "
                sSQL &= ", [OperationStatusID] "
                sSQL &= ", [BlockText] "
                sSQL &= ", [OriginalProductID] "
                sSQL &= ", [WastagePercentApplied] "
                sSQL &= ", [MoveTo] "
                sSQL &= ", [DrawingReference] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Whole numbers are appended directly. Doubles and decimals use the invariant
                ' culture so the decimal point is always a dot. For example, 1.5 setup hours is
                ' written as 1.5, not 1,5, which would split into two values.
                sSQL &= "  " & .OperationNo
                sSQL &= ", " & .WorkCentreID
                sSQL &= ", " & _dbcConnector.Str2SQL(.OperationDesc)
                sSQL &= ", " & Convert.ToString(.SetupHours, CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.FabricationHours, CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.ActualSetupHours, CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.ActualFabHours, CultureInfo.InvariantCulture)
                sSQL &= ", " & .JobID
                sSQL &= ", " & .BOMNodeID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & Convert.ToString(.Quantity, CultureInfo.InvariantCulture)
                sSQL &= ", " & _dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", " & .RoutingOpID
                sSQL &= ", " & Convert.ToString(.ProcessUnitCost, CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.ProcessTotalCost, CultureInfo.InvariantCulture)
                ' .Date drops the time of day, so only the calendar date is written. An unset date
                ' is passed to Date2SQL as DateTime's minimum value.
                sSQL &= ", " & _dbcConnector.Date2SQL(.StartDate.Date)
                sSQL &= ", " & _dbcConnector.Date2SQL(.EndDate.Date)
                sSQL &= ", " & Convert.ToString(.ActualHours, CultureInfo.InvariantCulture)
                sSQL &= ", " & .OperationStatusID
                sSQL &= ", " & _dbcConnector.Str2SQL(.BlockText)
                sSQL &= ", " & .OriginalProductID
                sSQL &= ", " & Convert.ToString(.WastagePercentApplied, CultureInfo.InvariantCulture)
                sSQL &= ", " & _dbcConnector.Str2SQL(.MoveTo)
                sSQL &= ", " & _dbcConnector.Str2SQL(.DrawingReference)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes the same columns as the insert except OriginalProductID and WastagePercentApplied,
    ''' which this statement never changes. It also does not apply the OriginalProductID fallback.
    ''' </summary>
    Public Function GetSQL_Update_MFG_JobOperation(ByVal typMFG_JobOperation As cls_MFG_JobOperation) As String
        Dim sSQL As String = ""
        Try
            With typMFG_JobOperation
                sSQL = " UPDATE [MFG_JobOperation] "
                sSQL &= " SET "
                sSQL &= "  [OperationNo] = " & .OperationNo
                sSQL &= ", [WorkCentreID] = " & .WorkCentreID
                sSQL &= ", [OperationDesc] = " & _dbcConnector.Str2SQL(.OperationDesc)
                sSQL &= ", [SetupHours] = " & Convert.ToString(.SetupHours, CultureInfo.InvariantCulture)
                sSQL &= ", [FabricationHours] = " & Convert.ToString(.FabricationHours, CultureInfo.InvariantCulture)
                sSQL &= ", [ActualSetupHours] = " & Convert.ToString(.ActualSetupHours, CultureInfo.InvariantCulture)
                sSQL &= ", [ActualFabHours] = " & Convert.ToString(.ActualFabHours, CultureInfo.InvariantCulture)
                sSQL &= ", [JobID] = " & .JobID
                sSQL &= ", [BOMNodeID] = " & .BOMNodeID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [Quantity] = " & Convert.ToString(.Quantity, CultureInfo.InvariantCulture)
                sSQL &= ", [ProductDesc] = " & _dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", [RoutingOpID] = " & .RoutingOpID
                sSQL &= ", [ProcessUnitCost] = " & Convert.ToString(.ProcessUnitCost, CultureInfo.InvariantCulture)
                sSQL &= ", [ProcessTotalCost] = " & Convert.ToString(.ProcessTotalCost, CultureInfo.InvariantCulture)
                sSQL &= ", [StartDate] = " & _dbcConnector.Date2SQL(.StartDate.Date)
                sSQL &= ", [EndDate] = " & _dbcConnector.Date2SQL(.EndDate.Date)
                sSQL &= ", [ActualHours] = " & Convert.ToString(.ActualHours, CultureInfo.InvariantCulture)
                sSQL &= ", [OperationStatusID] = " & .OperationStatusID
                sSQL &= ", [BlockText] = " & _dbcConnector.Str2SQL(.BlockText)
                sSQL &= ", [MoveTo] = " & _dbcConnector.Str2SQL(.MoveTo)
                sSQL &= ", [DrawingReference] = " & _dbcConnector.Str2SQL(.DrawingReference)
                ' The row is chosen by ID alone. For ID 5 the statement ends with WHERE [ID] = 5,
                ' and an ID of 0 targets whatever row has ID 0.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only the ID of the passed object is used. Every other property is ignored.
    ''' </summary>
    Public Function GetSQL_Delete_MFG_JobOperation(ByVal typMFG_JobOperation As cls_MFG_JobOperation) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [MFG_JobOperation] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typMFG_JobOperation.ID

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended unchanged after the last join, so the caller must supply its own
    ''' WHERE keyword. GetMFGJobOperationLines passes one with no leading space, which follows the
    ''' closing parenthesis of the last join.
    ''' </summary>
    Public Function GetSQL_MFG_JobOperation(Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [MFG_JobOperation].[ID] "
            ' The cast makes OperationNo a decimal column in the result, which is what the view
            ' later sorts on.
            sSQL &= ", CAST([MFG_JobOperation].[OperationNo] AS Decimal(18,6)) AS OperationNo "
            sSQL &= ", [MFG_JobOperation].[WorkCentreID] "
            sSQL &= ", [MFG_JobOperation].[OperationDesc] "
            sSQL &= ", [MFG_JobOperation].[SetupHours] "
            sSQL &= ", [MFG_JobOperation].[FabricationHours] "
            sSQL &= ", [MFG_JobOperation].[ActualSetupHours] "
            sSQL &= ", [MFG_JobOperation].[ActualFabHours] "
            sSQL &= ", [MFG_JobOperation].[JobID] "
            sSQL &= ", [MFG_JobOperation].[BOMNodeID] "
            sSQL &= ", [MFG_JobOperation].[ProductID] "
            sSQL &= ", [MFG_JobOperation].[Quantity] "
            sSQL &= ", [MFG_JobOperation].[ProductDesc] "
            sSQL &= ", [MFG_JobOperation].[RoutingOpID] "
            sSQL &= ", [MFG_JobOperation].[ProcessUnitCost] "
            sSQL &= ", [MFG_JobOperation].[ProcessTotalCost] "
            sSQL &= ", [MFG_JobOperation].[StartDate] "
            sSQL &= ", [MFG_JobOperation].[EndDate] "
            sSQL &= ", [MFG_JobOperation].[ActualHours] "
            sSQL &= ", [MFG_JobOperation].[OperationStatusID] "
            sSQL &= ", [MFG_JobOperation].[BlockText] "
            sSQL &= ", [MFG_JobOperation].[OriginalProductID] "
            sSQL &= ", [MFG_JobOperation].[WastagePercentApplied] "

            ' The last argument is the column name the row mapper reads back. The Status and
            ' Status_ML names refer to the Param aliases set up in the joins below.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "Status", "Status_ML", "OperationStatusCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreDesc")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "Product", "Product_ML", "ProductCode")

            ' ISNULL turns the values of missing work centre, product or routing rows into 0, so
            ' these columns are never null even when a LEFT JOIN finds nothing.
            sSQL &= ", isnull(Product.Wastage, 0) as ProductWastagePercent "
            sSQL &= ", ISNULL([MFG_WorkCentre].[DirectHour],0) AS WorkCentreDirectHour "
            sSQL &= ", ISNULL([MFG_WorkCentre].[OverheadPerc],0) AS WorkCentreOverhead "
            sSQL &= ", ISNULL([MFG_WorkCentre].[Offsite],0) AS Offsite "

            sSQL &= ", ISNULL([MFG_RoutingOperation].SetupHours,0) AS RoutSetupHours "
            sSQL &= ", ISNULL([MFG_RoutingOperation].FabricationHours,0) AS RoutFabHours "
            sSQL &= ", ISNULL([MFG_RoutingOperation].[Quantity],0) AS RoutQuantity"
            sSQL &= ", [MFG_JobOperation].[MoveTo] "
            sSQL &= ", [MFG_JobOperation].[DrawingReference] "
            sSQL &= " FROM [MFG_JobOperation] "
            ' LEFT JOINs keep each job operation row even when its work centre, product, routing
            ' operation or status is missing. The multilingual tables join only on the current
            ' language ID.
            sSQL &= " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = MFG_JobOperation.WorkCentreID "
            sSQL &= " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
            sSQL &= " AND MFG_WorkCentre_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"

            sSQL &= " LEFT JOIN Product ON Product.ID = MFG_JobOperation.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = "
            sSQL &= _chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN MFG_RoutingOperation ON MFG_RoutingOperation.ID = MFG_JobOperation.RoutingOpID "
            ' Param is joined twice under aliases, as Status here and as Status_ML for its text,
            ' to match the names used in the multilingual fields above.
            sSQL &= " LEFT JOIN Param AS [Status] ON [MFG_JobOperation].[OperationStatusID] = Status.ID "
            sSQL &= " LEFT JOIN Param_ML AS [Status_ML] ON (Status_ML.ParamID = Status.ID AND Status_ML.LanguageID = "
            sSQL &= _chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= sCondition
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the job's operations as a sorted view. It returns Nothing when the dataset is empty
    ''' or an exception occurs, because those paths leave the function without a Return. An empty
    ''' result is also reported through Err_Handler with the connector's last error.
    ''' </summary>
    Public Function GetMFGJobOperationLines(ByVal lMFGJobID As Long) As DataView
        Try
            Dim dstData As DataSet
            Dim sSQL As String = ""
            Dim dtvData As DataView = Nothing

            ' lMFGJobID is a Long, so the condition text can only hold a number.
            sSQL = GetSQL_MFG_JobOperation("WHERE JobID = " & lMFGJobID)

            dstData = _dbcConnector.GetDataSet(sSQL)
            If _dbcConnector.DatasetIsEmpty(dstData) = TriState.True Then
                _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If

            gcmlFunction.SetDefault(dstData, "")
            With dstData.Tables(0)
                ' Clearing the defaults and making ID auto-increment means rows added to this
                ' table in memory get IDs starting at the tick count at load time, stepping by 1.
                ' This keeps them separate from the small database IDs already loaded.
                .Columns("ID").DefaultValue = Nothing
                .Columns("ID").AutoIncrement = True
                .Columns("ID").AutoIncrementSeed = Now.Ticks
                .Columns("ID").AutoIncrementStep = 1
                .Columns("OperationNo").DefaultValue = Nothing
            End With

            dtvData = New DataView(dstData.Tables(0))
            ' Sorting the view fixes the row order that Populate_MFG_JobOperation indexes with
            ' lRow. Because OperationNo was cast to decimal, the sort is numeric, so 2 comes
            ' before 10.
            dtvData.Sort = "OperationNo"
            Return dtvData

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
