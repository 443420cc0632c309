' Builds the T-SQL text the manufacturing job class uses to insert, update, select and re-status
' MFG_Job rows, to find the next run number for a product, and to reverse the committed stock
' quantities a job holds in WMS_ProdWH. Values are concatenated directly into the statements.
' Decimals are formatted in the invariant culture, and strings and dates pass through the
' connector's Str2SQL and Date2SQL helpers. The loaders pass GetSQL_MFG_Job to the connector's
' GetDataSet and hand row 0 to Populate_MFG_Job. The instance loader then adds process lines,
' routing and BOM headers, and afterwards copies the BOM name onto the parent process, so that
' step needs the earlier loads. Each builder traps exceptions through the error handler and still
' returns its string.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Management
Imports ICS.Connections
Imports AdvancedSearch
Imports ICS.Interface
Imports ICS.Interface.classes
Imports ICS.Interface.classes.Tables.PopUp_Window
Imports ICS.Interface.CustomClasses
Imports DevExpress.XtraRichEdit
Imports ICS.Interface.CustomClasses.Lists
Imports ICS.Interface.Tables
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums.Enums
Imports DevExpress.XtraEditors
Imports DevExpress.Pdf
Imports System.Web

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails    'the details of how to select a value.


#Region "MFG_Job Operations"


#Region "Table MFG_Job"
    Public Function GetSQL_RollbackLinesCommit(ByVal typMFG_Job As cls_MFG_Job, ByVal bWasForecast As Boolean) As String
        Dim sSQL As String = ""

        Try
            sSQL &= " DECLARE @MfgJobID AS Bigint" & vbNewLine
            sSQL &= " DECLARE @WarehouseID AS Bigint" & vbNewLine
            ' The variables let the several UNION branches below share one job ID and warehouse ID
            ' instead of repeating the literals in each branch.
            sSQL &= " SET @MfgJobID = " & typMFG_Job.ID & vbNewLine
            sSQL &= " SET @WarehouseID = " & typMFG_Job._PreviousWarehouseID & vbNewLine

            sSQL &= "UPDATE WMS_ProdWH " & vbNewLine
            If bWasForecast Then
                sSQL &= "SET FcstMFGCommittedQty  = FcstMFGCommittedQty - JobLines.SOHQuantity " & vbNewLine
            Else
                ''Update the quantity
                sSQL &= "SET MFGCommittedQty  = MFGCommittedQty - JobLines.SOHQuantity " & vbNewLine
            End If
            sSQL &= "FROM " & vbNewLine
            sSQL &= "WMS_ProdWH " & vbNewLine
            sSQL &= "INNER JOIN ( " & vbNewLine
            ' The inner query gathers signed quantity rows from four sources into one set. This
            ' outer SELECT sums them per ProductID, so each product meets WMS_ProdWH at most once
            ' in the join.
            sSQL &= "		SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID " & vbNewLine
            sSQL &= "		FROM " & vbNewLine
            sSQL &= "		( " & vbNewLine
            ' Each non-top-level process line is scaled by the previous outstanding job quantity.
            ' For example, a component used at 2 per unit with _PreviousOutstanding 10 adds 20 to
            ' that product's total.
            sSQL &= "			SELECT SOHQuantity * " & typMFG_Job._PreviousOutstanding.ToString(System.Globalization.CultureInfo.InvariantCulture) & " as SOHQuantity , MFG_JobProcess.ProductID " & vbNewLine
            sSQL &= "			FROM MFG_JobProcess " & vbNewLine
            sSQL &= "			INNER JOIN MFG_Job ON MFG_Job.ID = MFG_JobProcess.JobID  " & vbNewLine
            sSQL &= "			WHERE TopLevel = 0 AND MFG_Job.ID = @MfgJobID " & vbNewLine
            sSQL &= "			UNION ALL" & vbNewLine
            ' The unallocated variance quantity (Quantity minus AmountAllocated) is added for
            ' VariationType 2 and subtracted for every other type. For example, a type 1 variance
            ' with Quantity 5 and AmountAllocated 2 gives -3 on the original product.
            sSQL &= "			SELECT CASE WHEN VariationType = 2 THEN " & vbNewLine
            sSQL &= "				(MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) " & vbNewLine
            sSQL &= "			ELSE " & vbNewLine
            sSQL &= "				(MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) * -1 " & vbNewLine
            sSQL &= "			END AS SOHQuantity, MFG_JobVariance.ProductID " & vbNewLine
            sSQL &= "			FROM MFG_JobVariance " & vbNewLine
            sSQL &= "			INNER JOIN MFG_Job on MFG_Job.ID = MFG_JobVariance.JobID " & vbNewLine
            sSQL &= "			WHERE MFG_Job.ID = @MfgJobID " & vbNewLine
            'Alloc Against New Product
            sSQL &= "			UNION ALL " & vbNewLine
            ' For VariationType 1 only, the same unallocated amount is also counted as positive
            ' against NewProductID. In the example above, the 3 therefore moves from the old
            ' product to the new one. This branch leaves its first column unnamed, because UNION
            ' ALL takes its column names from the first branch.
            sSQL &= "			SELECT " & vbNewLine
            sSQL &= "				(MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) " & vbNewLine
            sSQL &= "				, MFG_JobVariance.NewProductID AS ProductID " & vbNewLine
            sSQL &= "			FROM MFG_JobVariance " & vbNewLine
            sSQL &= "			INNER JOIN MFG_Job on MFG_Job.ID = MFG_JobVariance.JobID " & vbNewLine
            sSQL &= "			WHERE MFG_Job.ID = @MfgJobID AND MFG_JobVariance.VariationType = 1 " & vbNewLine
            'Issues Below
            sSQL &= "			UNION ALL " & vbNewLine
            ' Parts picked but not yet used are subtracted. For example, PickedQty 4 and UsedQty 1
            ' give -3. Combined with the earlier examples on one product, 20 - 3 - 3 = 14 is taken
            ' off the committed quantity.
            sSQL &= "			SELECT (PickedQty - UsedQty) * -1 AS SOHQuantity, ProductID " & vbNewLine
            sSQL &= "			FROM MFG_JobPartsUsed " & vbNewLine
            sSQL &= "			WHERE JobID = @MfgJobID " & vbNewLine
            sSQL &= "		) AS JobLines " & vbNewLine
            ' The grouped set is inner-joined to WMS_ProdWH on product and @WarehouseID. Products
            ' with no WMS_ProdWH row in that warehouse are not updated, a net total of zero leaves
            ' the stored quantity unchanged, and a negative total raises it.
            sSQL &= "		GROUP BY ProductID " & vbNewLine
            ''Get the total amount on the run.
            ''Remove any variations 
            ''Add any Parts Used.
            sSQL &= ") AS JobLines ON JobLines.ProductID = WMS_ProdWH.ProductID AND WMS_ProdWH.WarehouseID = @WarehouseID" & vbNewLine
        Catch ex As Exception
            ' On an exception the handler is called and the text built so far is returned, so the
            ' caller still receives a string. Every builder below follows the same pattern.
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Produces one INSERT that names 53 columns and a VALUES list in the same order, so a column
    ''' added to one list must be added at the same position in the other. ID is not supplied.
    ''' UseParentWorkCentre and RequireDateRecalc are not written here.
    ''' </summary>
    Public Function GetSQL_Insert_MFG_Job(ByVal typMFG_Job As cls_MFG_Job) As String
        Dim sSQL As String = ""
        Try
            With typMFG_Job
                sSQL = " INSERT INTO [MFG_Job] "
                sSQL &= " ( "
                sSQL &= "  [JobNumber] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [BOMID] "
                sSQL &= ", [RoutingID] "
                sSQL &= ", [SpecialJobFlag] "
                sSQL &= ", [Quantity] "
                sSQL &= ", [OriginalQuantity] "
                sSQL &= ", [DateEntered] "
                sSQL &= ", [JobDate] "
                sSQL &= ", [DateRequired] "
                sSQL &= ", [DateCompleted] "
                sSQL &= ", [ScheduledStartDate] "
                sSQL &= ", [ScheduledFinishDate] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [FGWarehouseID] "
                sSQL &= ", [BudgetHours] "
                sSQL &= ", [BudgetAmount] "
                sSQL &= ", [ActualHours] "
                sSQL &= ", [ActualHoursEntered] "
                sSQL &= ", [LabourRate] "
                sSQL &= ", [ActualAmount] "
                sSQL &= ", [DebitMaterial] "
                sSQL &= ", [CreditFinishedGoods] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [Drawing] "
                sSQL &= ", [Notes] "
                sSQL &= ", [OutstandingQuantity] "
                sSQL &= ", [CompletedQuantity] "
                sSQL &= ", [RunNumber] "
                sSQL &= ", [RunReference] "
                sSQL &= ", [PrintVersion] "
                sSQL &= ", [SalesOrderLineID] "
                sSQL &= ", [TotalLabourCost] "
                sSQL &= ", [TotalOverheadCost] "
                sSQL &= ", [TotalMaterialCost] "
                sSQL &= ", [TotalExternalProcCost] "
                sSQL &= ", [LastCompletionDate] "
                sSQL &= ", [ActivePickJobID] "
                sSQL &= ", [PickedQty] "
                sSQL &= ", [WorkCentreID] "
                sSQL &= ", [ParentJobID] "
                sSQL &= ", [TopMostJobID] "
                sSQL &= ", [ChassisID] "
                sSQL &= ", [ExternalJobID] "
                sSQL &= ", [RequestCompletion] "
                sSQL &= ", [RequestCompletionDate] "
                sSQL &= ", [RequestCompletionUserID] "
                sSQL &= ", [isRunReleased] "
                sSQL &= ", [RunJobSequence] "
                sSQL &= ", [ProductionSequence] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Text fields go through Str2SQL and dates through Date2SQL, while numeric IDs and
                ' flags are concatenated as they stand.
                sSQL &= "  " & _dbcConnector.Str2SQL(.JobNumber)
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .BOMID
                sSQL &= ", " & .RoutingID
                sSQL &= ", " & .SpecialJobFlag
                ' InvariantCulture keeps a period as the decimal separator whatever the
                ' workstation's regional settings. A value such as 12.5 is never emitted as 12,5,
                ' which SQL would read as two separate values.
                sSQL &= ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .OriginalQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' DateEntered and LastUpdated take the database server's clock through GetDate(),
                ' not a time supplied by the client.
                sSQL &= ", GetDate() "
                sSQL &= ", " & _dbcConnector.Date2SQL(.JobDate)
                sSQL &= ", " & _dbcConnector.Date2SQL(.DateRequired)
                sSQL &= ", " & _dbcConnector.Date2SQL(.DateCompleted)
                sSQL &= ", " & _dbcConnector.Date2SQL(.ScheduledStartDate)
                sSQL &= ", " & _dbcConnector.Date2SQL(.ScheduledFinishDate)
                sSQL &= ", " & .WarehouseID
                sSQL &= ", " & .FGWarehouseID
                sSQL &= ", " & .BudgetHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .BudgetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ActualHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ActualHoursEntered.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .LabourRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ActualAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' In Visual Basic, CInt on a True Boolean yields -1, so these flags, and
                ' IsRunReleased further down, are emitted as -1 or 0.
                sSQL &= ", " & CInt(.DebitMaterial)
                sSQL &= ", " & CInt(.CreditFinishedGoods)
                sSQL &= ", " & .StatusID
                sSQL &= ", getdate() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & .EnteredByID
                sSQL &= ", " & _dbcConnector.Str2SQL(.Drawing)
                sSQL &= ", " & _dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .OutstandingQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .CompletedQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .RunNumber
                sSQL &= ", " & _dbcConnector.Str2SQL(.RunReference)
                sSQL &= ", " & .PrintVersion
                sSQL &= ", " & .SalesOrderLineID
                sSQL &= ", " & .TotalLabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TotalOverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TotalMaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TotalExternalProcCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & _dbcConnector.Date2SQL(.LastCompletionDate)
                sSQL &= ", " & .ActivePickJobID
                sSQL &= ", " & .PickedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .WorkCentreID
                sSQL &= ", " & .ParentJobID
                sSQL &= ", " & .TopMostJobID
                sSQL &= ", " & .ChassisID
                sSQL &= ", " & .ExternalJobID
                sSQL &= ", " & .RequestCompletion
                sSQL &= ", " & _dbcConnector.Date2SQL(.RequestCompletionDate)
                sSQL &= ", " & .RequestCompletionUserID
                sSQL &= ", " & CInt(.IsRunReleased)
                sSQL &= ", " & .RunJobSequence
                sSQL &= ", " & .ProductionSequence
                sSQL &= " ) "
            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites the same column set as the insert, keyed on ID. OriginalQuantity and DateEntered
    ''' are left out, so they keep the values written at insert time. LastUpdated is reset to the
    ''' server time on every update.
    ''' </summary>
    Public Function GetSQL_Update_MFG_Job(ByVal typMFG_Job As cls_MFG_Job) As String
        Dim sSQL As String = ""
        Try
            With typMFG_Job
                sSQL = " UPDATE [MFG_Job] "
                sSQL &= " SET "
                sSQL &= "  [JobNumber] = " & _dbcConnector.Str2SQL(.JobNumber)
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [BOMID] = " & .BOMID
                sSQL &= ", [RoutingID] = " & .RoutingID
                sSQL &= ", [SpecialJobFlag] = " & .SpecialJobFlag
                sSQL &= ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [JobDate] = " & _dbcConnector.Date2SQL(.JobDate)
                sSQL &= ", [DateRequired] = " & _dbcConnector.Date2SQL(.DateRequired)
                sSQL &= ", [DateCompleted] = " & _dbcConnector.Date2SQL(.DateCompleted)
                sSQL &= ", [ScheduledStartDate] = " & _dbcConnector.Date2SQL(.ScheduledStartDate)
                sSQL &= ", [ScheduledFinishDate] = " & _dbcConnector.Date2SQL(.ScheduledFinishDate)
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [FGWarehouseID] = " & .FGWarehouseID
                sSQL &= ", [BudgetHours] = " & .BudgetHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [BudgetAmount] = " & .BudgetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ActualHours] = " & .ActualHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ActualHoursEntered] = " & .ActualHoursEntered.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [LabourRate] = " & .LabourRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ActualAmount] = " & .ActualAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [DebitMaterial] = " & CInt(.DebitMaterial)
                sSQL &= ", [CreditFinishedGoods] = " & CInt(.CreditFinishedGoods)
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [Drawing] = " & _dbcConnector.Str2SQL(.Drawing)
                sSQL &= ", [Notes] = " & _dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [OutstandingQuantity] = " & .OutstandingQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [CompletedQuantity] = " & .CompletedQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [RunNumber] = " & .RunNumber
                sSQL &= ", [RunReference] = " & _dbcConnector.Str2SQL(.RunReference)
                sSQL &= ", [PrintVersion] = " & .PrintVersion
                sSQL &= ", [SalesOrderLineID] = " & .SalesOrderLineID
                sSQL &= ", [TotalLabourCost] = " & .TotalLabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TotalOverheadCost] = " & .TotalOverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TotalMaterialCost] = " & .TotalMaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TotalExternalProcCost] = " & .TotalExternalProcCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [LastCompletionDate] = " & _dbcConnector.Date2SQL(.LastCompletionDate)
                sSQL &= ", [ActivePickJobID] = " & .ActivePickJobID
                sSQL &= ", [PickedQty] = " & .PickedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [WorkCentreID] = " & .WorkCentreID
                sSQL &= ", [ParentJobID] = " & .ParentJobID
                sSQL &= ", [TopMostJobID] = " & .TopMostJobID
                sSQL &= ", [ChassisID] = " & .ChassisID
                sSQL &= ", [ExternalJobID] = " & .ExternalJobID
                sSQL &= ", [RequestCompletion] = " & .RequestCompletion
                sSQL &= ", [RequestCompletionDate] = " & _dbcConnector.Date2SQL(.RequestCompletionDate)
                sSQL &= ", [RequestCompletionUserID] = " & .RequestCompletionUserID
                sSQL &= ", [isRunReleased] = " & CInt(.IsRunReleased)
                sSQL &= ", [RunJobSequence] = " & .RunJobSequence
                sSQL &= ", [ProductionSequence] = " & .ProductionSequence
                ' .ID is appended directly after the equals sign, so the object must already carry
                ' the ID of the stored row it is meant to overwrite.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This method is shared, so it can be called without an instance, as GetMFGJob does.
    ''' sCondition is appended verbatim after FROM and must start with its own keyword, as in the
    ''' callers' " WHERE [ID] = ..." clauses. An empty condition selects every job. The rows
    ''' returned are what the loaders below hand to Populate_MFG_Job.
    ''' </summary>
    Public Shared Function GetSQL_MFG_Job(Optional ByVal sCondition As String = "", Optional ByVal typConnection As clsConnectionVars = Nothing) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [JobNumber] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [BOMID] "
            sSQL &= ", [RoutingID] "
            sSQL &= ", [SpecialJobFlag] "
            sSQL &= ", [Quantity] "
            sSQL &= ", [OriginalQuantity] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [JobDate] "
            sSQL &= ", [DateRequired] "
            sSQL &= ", [DateCompleted] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [FGWarehouseID] "
            sSQL &= ", [BudgetHours] "
            sSQL &= ", [BudgetAmount] "
            sSQL &= ", [ActualHours] "
            sSQL &= ", [ActualHoursEntered] "
            sSQL &= ", [LabourRate] "
            sSQL &= ", [ActualAmount] "
            sSQL &= ", [DebitMaterial] "
            sSQL &= ", [CreditFinishedGoods] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [Drawing] "
            sSQL &= ", [Notes] "
            sSQL &= ", [OutstandingQuantity] "
            sSQL &= ", [CompletedQuantity] "
            sSQL &= ", [RunNumber] "
            sSQL &= ", [RunReference] "
            sSQL &= ", [PrintVersion] "
            sSQL &= ", [SalesOrderLineID] "
            sSQL &= ", [TotalLabourCost] "
            sSQL &= ", [TotalOverheadCost] "
            sSQL &= ", [TotalMaterialCost] "
            sSQL &= ", [TotalExternalProcCost] "
            sSQL &= ", [ScheduledStartDate] "
            sSQL &= ", [ScheduledFinishDate] "
            sSQL &= ", [LastCompletionDate] "
            sSQL &= ", [ActivePickJobID] "
            sSQL &= ", [PickedQty] "
            sSQL &= ", [WorkCentreID] "
            sSQL &= ", [ParentJobID] "
            sSQL &= ", [TopMostJobID] "
            sSQL &= ", [ChassisID] "
            sSQL &= ", [ExternalJobID] "
            sSQL &= ", [RequestCompletion]  "
            sSQL &= ", [RequestCompletionDate] "
            sSQL &= ", [RequestCompletionUserID] "
            ' UseParentWorkCentre and RequireDateRecalc are read here, but neither the insert
            ' builder nor the update builder above writes them.
            sSQL &= ", [UseParentWorkCentre] "
            sSQL &= ", [RequireDateRecalc] "
            sSQL &= ", [isRunReleased] "
            sSQL &= ", [RunJobSequence] "
            sSQL &= ", [ProductionSequence] "
            sSQL &= " FROM [MFG_Job] "
            sSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region
    ''' <summary>
    ''' Returns the SQL to Get the Last Added Run.
    ''' </summary>
    ''' <param name="lProductID">ProductID for the parent item</param>
    ''' <param name="sRunNo">The Run Number we want to be at least set</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSQL_LargestRunNo(ByVal lProductID As Long, ByVal sRunNo As String) As String
        ' Yields the next run number for a product, raised to sRunNo when that value is higher.
        ' Val reads the leading number of sRunNo, so an empty or non-numeric string gives 0 and
        ' only the inner CASE is emitted.
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT "
            ' With sRunNo "5": a MAX of 3 gives 5, no earlier runs (MAX is NULL) also gives 5, and
            ' a MAX of 7 falls through to the inner CASE and gives 8.
            If Val(sRunNo) > 0 Then
                sSQL &= "  CASE WHEN (MAX(RunNumber)   <  " & Val(sRunNo) & ") or MAX(RunNumber) is NULL THEN   " ''Set it to this Run Number.
                sSQL &= "   " & Val(sRunNo) & vbNewLine
                sSQL &= "ELSE " & vbNewLine
            End If
            ' Without a floor, a product with no jobs starts at 1 and otherwise gets
            ' MAX(RunNumber) + 1. For example, a MAX of 7 gives 8.
            sSQL &= "  CASE WHEN MAX(RunNumber) IS NULL THEN " & vbNewLine
            sSQL &= "   1 " & vbNewLine
            sSQL &= " ELSE " & vbNewLine
            sSQL &= "   MAX(RunNumber) + 1 "
            sSQL &= " END  "
            ' This END closes the outer CASE opened above. It must be emitted under the same
            ' condition as that CASE, or the CASE/END pairs would not match.
            If Val(sRunNo) > 0 Then
                ''End If
                sSQL &= " END "
            End If
            ' Because the SELECT is a bare aggregate, it returns exactly one row even when the
            ' product has no jobs, which is how the NULL branches above are reached.
            sSQL &= " AS RunNumber FROM MFG_Job WHERE ProductID = " & lProductID
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' A convenience overload that wraps the ID in a WHERE clause and delegates to the string
    ''' overload. Unlike the shared GetMFGJob, it loads BOM and routing details by default.
    ''' </summary>
    Public Function GetMFG_Job(ByVal lMFG_JobID As Long, Optional ByVal bHeaderOnly As Boolean = False, Optional ByVal bGetBOMDetails As Boolean = True) As cls_MFG_Job
        GetMFG_Job = New cls_MFG_Job
        Dim sSQL As String = ""

        Try
            GetMFG_Job = GetMFG_Job(" WHERE [ID] = " & lMFG_JobID, bHeaderOnly, bGetBOMDetails)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the data for the Current Job.
    ''' </summary>
    ''' <param name="typConnection"> Connection handle</param>
    ''' <param name="lJobID">Current Job ID,</param>
    ''' <param name="bHeaderOnly">get the header (Details Such as the nams etc) only, default is false</param>
    ''' <param name="bGetBOMDetails">Get the BOM deatils default is true</param>
    ''' <returns></returns>
    ''' <remarks>The Initial Job Class</remarks>
    Public Shared Function GetMFGJob(ByVal typConnection As clsConnectionVars, ByVal lJobID As Long, Optional ByVal bHeaderOnly As Boolean = False, Optional ByVal bGetBOMDetails As Boolean = False) As cls_MFG_Job
        ' A shared loader that takes an explicit connection instead of using the instance's
        ' fields. It reads only the header row and does not load processes, routing or BOM
        ' details.
        GetMFGJob = New cls_MFG_Job
        Dim sSQL As String = ""

        Try
            Dim oDs As DataSet = Nothing
            sSQL = GetSQL_MFG_Job(" WHERE [ID] = " & lJobID, typConnection)
            oDs = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only row index 0 of the returned DataSet is passed to Populate_MFG_Job.
            GetMFGJob = Populate_MFG_Job(typConnection, oDs, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Loads the header from the first row matching sSearchClause through the instance connection.
    ''' It then adds process lines unless bHeaderOnly is set, and adds routing and BOM headers when
    ''' bGetBOMDetails is set.
    ''' </summary>
    Public Function GetMFG_Job(ByVal sSearchClause As String, ByVal bHeaderOnly As Boolean, ByVal bGetBOMDetails As Boolean) As cls_MFG_Job
        GetMFG_Job = New cls_MFG_Job
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_MFG_Job(sSearchClause, _typConnection)

            Dim oDs As DataSet = _dbcConnector.GetDataSet(sSQL)
            GetMFG_Job = Populate_MFG_Job(_typConnection, oDs, 0)
            ' The tick count is taken once, after the header load, and passed to GetJobData.
            Dim lTimeTicks As Long = Now.Ticks


            If Not bHeaderOnly = True Then
                'Get the Jobs
                GetMFG_Job.Processes = GetJobData(GetMFG_Job.ID, lTimeTicks)
            End If

            ' Routing and BOM headers are fetched only when their IDs are positive. A zero or
            ' negative ID leaves the property as Populate_MFG_Job set it.
            If bGetBOMDetails Then
                If GetMFG_Job.RoutingID > 0 Then GetMFG_Job.RoutingDetails = clsRoutingDetail.GetMFG_RoutingDetail(_typConnection, GetMFG_Job.RoutingID, True, False)
                If GetMFG_Job.BOMID > 0 Then GetMFG_Job.BOMDetails = clsBOM.GetBOMHeader(GetMFG_Job.BOMID, _typConnection)
            End If

            ' This step runs only when both processes and BOM details were requested, because it
            ' reads both. An empty Processes array skips it.
            If bHeaderOnly = False And bGetBOMDetails = True Then
                If GetMFG_Job.Processes.Length > 0 Then
                    ' Element 0 of Processes is treated as the parent process. It takes the BOM
                    ' header's Name only when that header's ID is positive; otherwise it keeps its
                    ' existing description.
                    Dim typProcess As cls_MFG_BOMProcess = GetMFG_Job.Processes(0) 'The Parent
                    If GetMFG_Job.BOMDetails.ID > 0 Then
                        typProcess._Description = GetMFG_Job.BOMDetails.Name
                    End If
                End If
            End If
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Updates the Status Id when getting a value from the DB, Put Outside the form so that the ststus is updated in 1 statement.
    ''' </summary>
    ''' <param name="lMfgJobID">MFG_Job Id</param>
    ''' <param name="lStatusID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSQL_UpdateStatus(ByVal lMfgJobID As Long, ByVal lStatusID As Long) As String
        ' Produces a single UPDATE that touches only StatusID. A status change therefore does not
        ' need the full column rewrite that GetSQL_Update_MFG_Job performs.
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE MFG_Job "
            sSQL &= "   SET StatusID = " & lStatusID
            sSQL &= " WHERE ID = " & lMfgJobID
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

End Class
