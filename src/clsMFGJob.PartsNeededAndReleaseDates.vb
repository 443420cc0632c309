' Works out the parts a manufacturing job consumes and manages the earliest finish date of
' run-released jobs. PopulatePromptLines and GetTotalQtyAvail both measure what is still available
' as picked minus used quantity. GetPartsNeeded merges BOM lines, unsaved scrap lines and manual
' allocations into one total per product. CalcMinScheduledFinishReleased takes its earliest date
' from the SQL that CalcIsRunReleasedDateSQL builds and writes the derived dates back to the
' FORECASTING_MFG / MIN_JOB_RELEASE_DATE parameter row. GetMinReleasedStartDate reads that row
' back, so it must run after the update to see fresh values. CalculateBudgets totals hours and
' cost over a routing's operation lines.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports CentralHandlerLibrary.Handler
Imports CentralHandlerLibrary.Mail
Imports DBConnector.DBEnums
Imports DBConnector
Imports ManageParameters
Imports iGetDetails = AdvancedTextBox.iGetDetails
Imports AdvancedTextBox
Imports System.Web

Partial Public Class clsMFGJob
	Implements AdvancedTextBox.iGetDetails              '   MUST handle in-line


       ''' <summary>
       ''' Fills two prompt tables from the same view. Table 0 gets one summary row built from the
       ''' first view row plus the requested quantity. Table 1 gets one row per view row, tagged
       ''' with the given reason. An empty view throws on the first index and goes to the error
       ''' handler, so nothing is added.
       ''' </summary>
       Public Sub PopulatePromptLines(ByVal dtvPartsUsed As DataView, ByVal dtsPromptLines As DataSet, ByVal decQty As Decimal, ByVal lReasonID As Long)

           Try

               Dim drLine As DataRow


               ' The header row copies product and unit details from the first row only, so every
               ' row in the view is expected to share the same product.
               drLine = dtsPromptLines.Tables(0).NewRow
               drLine.Item("ProductID") = dtvPartsUsed(0).Item("ProductID")
               drLine.Item("ProductCode") = dtvPartsUsed(0).Item("ProductCode")
               drLine.Item("ProductDesc") = dtvPartsUsed(0).Item("ProductDesc")
               drLine.Item("UOMCode") = dtvPartsUsed(0).Item("UOMCode")
               drLine.Item("QtyNeeded") = decQty
               Try
                   ' If reading WorkCentreID fails, the error is swallowed so the header row is
                   ' still added without it.
                   drLine.Item("WorkCentreID") = dtvPartsUsed(0).Item("WorkCentreID")
               Catch ex As Exception

               End Try

               dtsPromptLines.Tables(0).Rows.Add(drLine)

               For iNextLine = 0 To dtvPartsUsed.Count - 1
                   drLine = dtsPromptLines.Tables(1).NewRow
                   drLine.Item("ProductID") = dtvPartsUsed(iNextLine).Item("ProductID")
                   drLine.Item("ProductCode") = dtvPartsUsed(iNextLine).Item("ProductCode")
                   drLine.Item("ProductDesc") = dtvPartsUsed(iNextLine).Item("ProductDesc")
                   drLine.Item("UOMID") = dtvPartsUsed(iNextLine).Item("UOMID")
                   drLine.Item("UOMCode") = dtvPartsUsed(iNextLine).Item("UOMCode")
                   drLine.Item("SerialBatch") = dtvPartsUsed(iNextLine).Item("SerialBatch")
                   drLine.Item("GradeID") = dtvPartsUsed(iNextLine).Item("GradeID")
                   drLine.Item("GradeCode") = dtvPartsUsed(iNextLine).Item("GradeCode")
                   drLine.Item("UseByDate") = dtvPartsUsed(iNextLine).Item("UseByDate")
                   drLine.Item("MfgDate") = dtvPartsUsed(iNextLine).Item("MfgDate")
                   drLine.Item("ReasonID") = lReasonID
                   ' Available quantity is PickedQty minus UsedQty, the same formula
                   ' GetTotalQtyAvail sums. For example, 12 picked and 5 used gives 7.
                   drLine.Item("QtyAvail") = dtvPartsUsed(iNextLine).Item("PickedQty") - dtvPartsUsed(iNextLine).Item("UsedQty")
                   drLine.Item("WorkCentreID") = dtvPartsUsed(iNextLine).Item("WorkCentreID")

                   dtsPromptLines.Tables(1).Rows.Add(drLine)

               Next

           Catch ex As Exception
               ' On an error, any rows already added to either table stay there.
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

       End Sub

       ''' <summary>
       ''' Puts the components needed for this job into a collection for consumption
       ''' </summary>
       ''' <param name="typMFGJob"></param>
       ''' <param name="dtsVarAllocate"></param>
       ''' <param name="decThisCompleted"></param>
       ''' <param name="lWorkCentreID"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Function GetPartsNeeded(ByVal typMFGJob As cls_MFG_Job, ByVal dtsVarAllocate As DataSet, ByVal decThisCompleted As Decimal, ByVal lWorkCentreID As Long) As Dictionary(Of Long, cls_MFG_JobPartsUsed)
           ' Keyed by product ID, so each product collects one running UsedQty from every source
           ' below.
           Dim ctlPartsUsed As New Dictionary(Of Long, cls_MFG_JobPartsUsed)
           Dim typPartsUsed As cls_MFG_JobPartsUsed
           Try
               Dim iNextLine As Integer
               ' When nothing was completed, BOM consumption is skipped, but scrap and allocations
               ' are still added.
               If decThisCompleted = 0 Then
               ElseIf decThisCompleted > 0 Then
                   '   get all the BOM lines...
                   Dim typBOMProcess As cls_MFG_BOMProcess
                   For iNextLine = 1 To typMFGJob.Processes.Count - 1
                       typBOMProcess = typMFGJob.Processes(iNextLine)
                       ' A BOM line counts only if three things hold: its parent is not
                       ' debit-assembly-only, it has no other BOM or it is itself marked
                       ' debit-assembly-only, and it is not applied to a sub job.
                       If Not typBOMProcess._ParentDebitAssemblyOnly AndAlso ((typBOMProcess.OtherBOMID > 0 And typBOMProcess.DebitAssemblyOnly = DBConnector.YesNoType.Yes) Or typBOMProcess.OtherBOMID = 0) AndAlso typBOMProcess.AppliedToSubJobID = 0 Then
                           '   the product IDs may be the same, but the value may have been entered into the parts
                           '   allocation "add lines" screen
                           If ctlPartsUsed.ContainsKey(typBOMProcess.ProductID) Then
                               ' BOM usage scales with output. For example, an SOH quantity of 2
                               ' per unit with 3 completed adds 6.
                               ctlPartsUsed(typBOMProcess.ProductID).UsedQty += typBOMProcess.SOHQuantity * decThisCompleted
                           Else
                               typPartsUsed = New cls_MFG_JobPartsUsed
                               typPartsUsed.UsedQty = typBOMProcess.SOHQuantity * decThisCompleted
                               typPartsUsed._NonInventoryItem = typBOMProcess._ProductNonInventory
                               typPartsUsed.WorkCentreID = lWorkCentreID
                               ctlPartsUsed.Add(typBOMProcess.ProductID, typPartsUsed)
                           End If
                       End If
                       typBOMProcess = Nothing
                   Next
               End If

               ' Only scrap lines with ID 0 are counted, so scrap already saved is not consumed a
               ' second time.
               For iNextLine = 0 To typMFGJob.ScrapLines.Count - 1
                   Dim typScrap As cls_MFG_JobScrap

                   If typMFGJob.ScrapLines(iNextLine).ID = 0 Then
                       typScrap = typMFGJob.ScrapLines(iNextLine)
                       If ctlPartsUsed.ContainsKey(typScrap.ProductID) Then
                           ctlPartsUsed(typScrap.ProductID).UsedQty += typScrap.Quantity
                       Else
                           typPartsUsed = New cls_MFG_JobPartsUsed
                           typPartsUsed.UsedQty = typScrap.Quantity
                           typPartsUsed._NonInventoryItem = typScrap._NonInventoryItem
                           ' Only new entries take the scrap reason. If the product already came
                           ' from the BOM, the scrap quantity is added without a reason.
                           typPartsUsed._ReasonID = typScrap.ReasonID
                           ctlPartsUsed.Add(typScrap.ProductID, typPartsUsed)
                       End If
                       typScrap = Nothing
                   End If

               Next

               '   add the parts used on this line
               Dim drRecord As DataRow
               Dim decQty As Decimal
               For iNextLine = 0 To dtsVarAllocate.Tables(0).Rows.Count - 1
                   drRecord = dtsVarAllocate.Tables(0).Rows(iNextLine)
                   ' Rows with a zero or blank ThisAllocation are ignored. Val on the text avoids
                   ' converting a null value.
                   If Val(drRecord.Item("ThisAllocation").ToString) = 0 Then
                   Else
                       decQty = drRecord.Item("ThisAllocation")

                       ' A substitution debits the original product and credits the new one.
                       ' Allocating 5 with ProductID 10 and NewProductID 20 leaves product 10 at
                       ' −5 and product 20 at +5.
                       If drRecord.Item("NewProductID") > 0 Then
                           decQty = decQty * -1    '   negative if a change
                       End If
                       '   original part
                       If ctlPartsUsed.ContainsKey(drRecord.Item("ProductID")) Then
                           ctlPartsUsed(drRecord.Item("ProductID")).UsedQty += decQty
                       Else
                           typPartsUsed = New cls_MFG_JobPartsUsed
                           typPartsUsed.UsedQty = decQty
                           typPartsUsed._NonInventoryItem = drRecord.Item("NonInventoryItem")
                           ctlPartsUsed.Add(drRecord.Item("ProductID"), typPartsUsed)
                       End If

                       '   new part
                       If Val(drRecord.Item("NewProductID").ToString) > 0 Then
                           If ctlPartsUsed.ContainsKey(drRecord.Item("NewProductID")) Then
                               ' The new product always gets the positive allocation, unlike the
                               ' original part, whose sign depends on the substitution.
                               ctlPartsUsed(drRecord.Item("NewProductID")).UsedQty += drRecord.Item("ThisAllocation")
                           Else
                               typPartsUsed = New cls_MFG_JobPartsUsed
                               typPartsUsed.UsedQty = drRecord.Item("ThisAllocation")
                               typPartsUsed._NonInventoryItem = drRecord.Item("NewNonInventoryItem")
                               ctlPartsUsed.Add(drRecord.Item("NewProductID"), typPartsUsed)
                           End If
                       End If
                   End If

                   drRecord = Nothing
               Next

           Catch ex As Exception
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           ' The dictionary is returned even after a caught error, so it may hold only the sources
           ' processed before the failure.
           Return ctlPartsUsed

       End Function

       ''' <summary>
       ''' Adds up picked minus used across all rows. An empty view returns 0.
       ''' </summary>
       Public Function GetTotalQtyAvail(ByVal dtvPartsUsed As DataView) As Decimal
           Try
               For iLineNo = 0 To dtvPartsUsed.Count - 1
                   GetTotalQtyAvail += dtvPartsUsed(iLineNo).Item("PickedQty") - dtvPartsUsed(iLineNo).Item("UsedQty")
               Next

           Catch ex As Exception
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function

       ''' <summary>
       ''' Finds the earliest finish date among run-released jobs, with today as the lower bound,
       ''' then stores it with derived dates in the parameter row. When asked, it returns the
       ''' validated date from GetMinReleasedStartDate instead. A date literal with only a time
       ''' means year 1, which marks "no date yet".
       ''' </summary>
       Public Function CalcMinScheduledFinishReleased(ByVal bValidationMessage As Boolean, Optional ByVal lWarehouseID As Long = 0) As DateTime

           Dim sSQLCommand As String = ""
           Dim dtsGet As DataSet
           CalcMinScheduledFinishReleased = #12:00:00 AM#
           Dim prmMin As New cls_Param
           Dim decMin_JobReleaseDate As Decimal = 0    '  (minimum days)
           Dim decMax_JobReleaseDate As Decimal = 0    '  (maximum days)
           Dim dtMin_JobReleaseMin As DateTime = Nothing    '  (minimum date based on days)
           Dim dtMin_JobReleaseMax As DateTime = Nothing    '  (maximum date based on days)
           Dim dtCurrent_MinJobReleaseDate As DateTime = Nothing    '  (minimum current job date anywhere)
           Dim dtCurrentDate As DateTime = Nothing

           Try

               '   minimum
               sSQLCommand = CalcIsRunReleasedDateSQL(True, lWarehouseID)
               dtsGet = _dbcConnector.GetDataSet(sSQLCommand)

               ' With no qualifying jobs, MIN returns NULL, so IsDate fails and the year-1 value
               ' stays until it is raised to today below.
               If _dbcConnector.DatasetIsEmpty(dtsGet) = False Then
                   If IsDate(dtsGet.Tables(0).Rows(0).Item("MinScheduledFinishDate")) Then
                       '   yes...
                       CalcMinScheduledFinishReleased = dtsGet.Tables(0).Rows(0).Item("MinScheduledFinishDate")
                   End If
               End If

               sSQLCommand = "SELECT * FROM PARAM "
               sSQLCommand &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "
               dtsGet = _dbcConnector.GetDataSet(sSQLCommand)
               If _dbcConnector.DatasetIsEmpty(dtsGet) = False Then
                   ' NumField3 and NumField4 hold the minimum and maximum day counts. These are
                   ' separate from NumField1 and NumField2, which GetMinReleasedStartDate uses for
                   ' validation.
                   decMin_JobReleaseDate = dtsGet.Tables(0).Rows(0).Item("NumField3")
                   decMax_JobReleaseDate = dtsGet.Tables(0).Rows(0).Item("NumField4")
               End If

               '   check the minimum date
               If CalcMinScheduledFinishReleased < Date.Today Then
                   ' Clamping keeps the stored date at today or later. For example, a job
                   ' finishing last week gives today.
                   CalcMinScheduledFinishReleased = Date.Today
               End If

               '   check them...
               If decMin_JobReleaseDate < 1 Then decMin_JobReleaseDate = 60
               ' A missing or non-positive setting falls back to 60 days, so a zero read from the
               ' row becomes 60.
               If decMax_JobReleaseDate < 1 Then decMax_JobReleaseDate = 60

               '   set up the default minimum finished date, should cover any jobs that are run released
               dtCurrent_MinJobReleaseDate = CalcMinScheduledFinishReleased

               '   minimum date based on days
               dtMin_JobReleaseMin = fncAddOperatingDays(lWarehouseID, 0, dtCurrent_MinJobReleaseDate, decMin_JobReleaseDate * -1, 8)

               '   maximum date based on days
               dtCurrentDate = Date.Today
               ' The same call using today and the negated maximum day count. The result is stored
               ' as DateField4.
               dtMin_JobReleaseMax = fncAddOperatingDays(lWarehouseID, 0, dtCurrentDate, decMax_JobReleaseDate * -1, 8)

               '   check the minimum date
               If CalcMinScheduledFinishReleased < Date.Today Then
                   CalcMinScheduledFinishReleased = Date.Today
               End If

               '   save these back in the parameter file...
               If CalcMinScheduledFinishReleased.Year > 1 Then
                   ' Writes five dates to the row. DateField1 holds the clamped minimum,
                   ' DateField2 the day-based minimum, DateField3 the starting date, DateField4
                   ' the day-based maximum and DateField5 today. DateField1 is what
                   ' GetMinReleasedStartDate returns.
                   sSQLCommand = "UPDATE PARAM set DateField1 = " & _dbcConnector.Date2SQL(CalcMinScheduledFinishReleased)
                   sSQLCommand &= " , DateField2 = " & _dbcConnector.Date2SQL(dtMin_JobReleaseMin)
                   sSQLCommand &= " , DateField3 = " & _dbcConnector.Date2SQL(dtCurrent_MinJobReleaseDate)
                   sSQLCommand &= " , DateField4 = " & _dbcConnector.Date2SQL(dtMin_JobReleaseMax)
                   '   only change the field for last min job
                   sSQLCommand &= " , DateField5 = " & _dbcConnector.Date2SQL(dtCurrentDate)
                   sSQLCommand &= " , LastUpdated = getDate() "
                   sSQLCommand &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "

                   _dbcConnector.ExecSQL(sSQLCommand)
                   ' ExecSQL failures are read from GetErrorException after the call rather than
                   ' caught as exceptions.
                   If _dbcConnector.GetErrorException IsNot Nothing Then
                       _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException.ToString, MsgBoxStyle.Critical)
                   End If
               End If

               If bValidationMessage Then
                   ' This runs after the UPDATE, so the value read back from DateField1 is the one
                   ' just saved.
                   CalcMinScheduledFinishReleased = GetMinReleasedStartDate(True, lWarehouseID)
               End If


           Catch ex As Exception
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function

       ''' <summary>
       ''' Builds a query over top-level jobs with a future scheduled start that are run released
       ''' and in one of three statuses. The inner query groups them by product line and keeps the
       ''' latest finish date and a job count per line. The outer query returns either the MIN of
       ''' those per-line dates or all columns.
       ''' </summary>
       Public Function CalcIsRunReleasedDateSQL(ByVal bJustDateNoDetails As Boolean, Optional ByVal lWarehouseID As Long = 0) As String
           Dim sSQLCommand As String = ""

           '   create a script for compatibility with all systems
           Dim lStatus_Ready As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, CType(4, ManageParameters.ReturnTypes), False)
           Dim lStatus_InProcess As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 2, CType(4, ManageParameters.ReturnTypes), False)
           Dim lStatus_ReleasePending As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 1, CType(4, ManageParameters.ReturnTypes), False)

           Try
               sSQLCommand = "SELECT "
               If bJustDateNoDetails Then
                   sSQLCommand &= " MIN(ScheduledFinishDate) as MinScheduledFinishDate "
               Else
                   sSQLCommand &= " * "
               End If
               sSQLCommand &= " FROM "

               sSQLCommand &= "(select "
               sSQLCommand &= " max(PRM.Code) as ProductLine,"
               sSQLCommand &= " max(PRD.CODE) ProductCode "
               sSQLCommand &= ", max(ScheduledFinishDate) ScheduledFinishDate, max(runReference) runReference "
               sSQLCommand &= " , count(MFG.ID) CountJobs "
               sSQLCommand &= "from MFG_Job MFG "
               sSQLCommand &= "join Product PRD on PRD.ID = MFG.ProductID "
               sSQLCommand &= "   join [Param] PRM on PRM.ID = PRD.ProductLineID "
               sSQLCommand &= "where MFG.scheduledstartdate is not null "
               If lWarehouseID > 0 Then
                   sSQLCommand &= "and MFG.WarehouseID = " & lWarehouseID
               End If
               ' Keeps only parent jobs, meaning those with no parent or that point to themselves,
               ' so sub jobs do not add extra runs.
               sSQLCommand &= "and (MFG.parentJobID = 0 or MFG.ID = MFG.ParentJobID) "
               sSQLCommand &= "and MFG.StatusID in (" & lStatus_ReleasePending & ", " & lStatus_Ready & ", " & lStatus_InProcess & ")"
               sSQLCommand &= "and MFG.ScheduledStartdate > getdate() "
               sSQLCommand &= "and MFG.isRunReleased = 1 "
               sSQLCommand &= " group by PRD.ProductLineID"
               ' The derived table is aliased so callers can append a WHERE on its columns, as
               ' GetMinReleasedStartDate does.
               sSQLCommand &= ") as ListOfRuns "

           Catch ex As Exception
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
       Return sSQLCommand
   End Function        'CalcIsRunReleasedDateSQL


   ''' <summary>
   ''' Returns the stored DateField1 and, when validation is requested, checks how many operating
   ''' days away it is. If it falls outside the configured window, it reports the problem and
   ''' optionally emails it. The returned date is the same whether or not validation fails.
   ''' </summary>
   Public Function GetMinReleasedStartDate(bAndValidate As Boolean, Optional ByVal lWarehouseID As Long = 0) As DateTime

       GetMinReleasedStartDate = #12:00:00 AM#

       Try
           Dim sSQLCommand As String = ""
           Dim dtsData As DataSet

           Dim intMinDaysBefore As Integer = 0
           Dim intMinDaysAfter As Integer = 0
           Dim intActualDaysBefore As Integer = 0
           Dim sEmailTo As String = ""
           Dim lEmailID As Long = 0

           Dim prmRegion As New cls_Param
           Dim sFailureMessage As String = ""
           Dim strParameterError As String = ""
           Dim sMailMessage As String = ""
           Dim strLineEndings As String = "<BR>"
           Dim sEmailType As String = ""
           Dim sEmailDetails As String = ""
           Dim drOneRecord As DataRow

           '   check parameters
           sSQLCommand = "SELECT * FROM PARAM "
           sSQLCommand &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "
           dtsData = _dbcConnector.GetDataSet(sSQLCommand)
           If _dbcConnector.DatasetIsEmpty(dtsData) = False Then
               lEmailID = dtsData.Tables(0).Rows(0).Item("ID")
               ' DateField1 is the date CalcMinScheduledFinishReleased last saved. If the row is
               ' missing, the year-1 default is returned.
               GetMinReleasedStartDate = dtsData.Tables(0).Rows(0).Item("DateField1")
               intMinDaysBefore = dtsData.Tables(0).Rows(0).Item("NumField1")
               intMinDaysAfter = dtsData.Tables(0).Rows(0).Item("NumField2")
               sEmailTo = dtsData.Tables(0).Rows(0).Item("TextField1").trim
           End If

           If bAndValidate = False Then
               Exit Function
           End If
           '   validate
           If intMinDaysBefore = 0 And intMinDaysAfter = 0 Then
               ' Each limit is off when it is 0. With both off, the function returns the stored
               ' date without checking.
               Exit Function   '   no validation
           End If

           '   check 
           intActualDaysBefore = fncCountOperatingDays(lWarehouseID, 0, Date.Today, GetMinReleasedStartDate, 0)

           '   is it within parameters
           sFailureMessage = ""
           ' For example, with NumField1 = 5 and the date 3 operating days away, the date is too
           ' early and message clsMFGJob_12 is used. With NumField2 = 20 and the date 25 days
           ' away, it is too late and clsMFGJob_13 is used. Only one message is built.
           If intMinDaysBefore > 0 And intActualDaysBefore < intMinDaysBefore Then
               '  Too early
               sFailureMessage = _chlHandler.GetMLMessage("clsMFGJob_12", {Format(GetMinReleasedStartDate, "dd/MM/yyyy"), intMinDaysBefore.ToString})
           ElseIf intMinDaysAfter > 0 And intActualDaysBefore > intMinDaysAfter Then
               sFailureMessage = _chlHandler.GetMLMessage("clsMFGJob_13", {Format(GetMinReleasedStartDate, "dd/MM/yyyy"), intMinDaysAfter.ToString})
               '   Too far out.
           End If
           If sFailureMessage <> "" Then
               '   get the data...
               sSQLCommand = CalcIsRunReleasedDateSQL(False, lWarehouseID)
               ' The filter goes on the outer select, so it lists the product-line runs that
               ' finish on or before the stored date. The invariant format keeps the date literal
               ' independent of the local culture.
               sSQLCommand &= " WHERE ScheduledFinishDate <= '" & GetMinReleasedStartDate.ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture) & "'"
               dtsData = _dbcConnector.GetDataSet(sSQLCommand)

               strParameterError = sFailureMessage
               If _dbcConnector.DatasetIsEmpty(dtsData) = False AndAlso dtsData.Tables(0).Rows.Count > 0 Then
                   strParameterError &= strLineEndings

                   ' Builds a header of column names followed by one comma-separated line per run,
                   ' with <BR> separators, so the same text can serve as an HTML mail body.
                   For Each colCalumn As DataColumn In dtsData.Tables(0).Columns
                       strParameterError &= colCalumn.ColumnName & ", "
                   Next
                   '   details
                   For Each drOneRecord In dtsData.Tables(0).Rows
                       strParameterError &= strLineEndings
                       For iColNo = 0 To dtsData.Tables(0).Columns.Count - 1
                           strParameterError &= drOneRecord.Item(iColNo) & ","
                       Next
                   Next
               End If

               ' The error handler gets the text with plain newlines, while the email below keeps
               ' the <BR> version.
               sMailMessage = strParameterError.Replace(strLineEndings, vbNewLine)
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMailMessage, MsgBoxStyle.Critical)
           End If

           '   do we email?
           If sFailureMessage <> "" And sEmailTo <> "" Then

               ' get the email type...
               lEmailID = Val(_typConnection.prmParameters.GetParamID("EMAILING_TYPE", CType(5, SearchParam_Types), 2, CType(6, SearchParam_SortByTypes)))

               Dim Mail_TypConnection As cls_Param = _typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, lEmailID)
               sEmailType = Mail_TypConnection.Description
               sEmailDetails = Mail_TypConnection.TextField1


               ' Mail is sent only when both the setup type and the details are present. Otherwise
               ' the failure is only reported through the handler.
               If sEmailDetails <> "" And sEmailType <> "" Then
                   Dim objMail As New CentralHandlerLibrary.clsMail(sEmailDetails)
                   '   email to it...
                   objMail.SendMail(sFailureMessage, strParameterError,
                   sEmailType, sEmailTo, "", "", True, Nothing)
                   objMail.Dispose()
               End If
           End If

       Catch ex As Exception
           _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
       End Try

   End Function    'GetMinReleasedStartDate


   ''' <summary>
   ''' Calculates the budget hours and budget amount from the routing operation lines
   ''' </summary>
   ''' <param name="typRouting"></param>
   ''' <param name="typConnection"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function CalculateBudgets(ByVal typRouting As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars) As cls_MFG_RoutingDetail
       ' Totals hours and cost over all operation lines and writes them back onto the routing
       ' passed in, which is also returned.
       Try
           Dim decBudgetHours As Decimal = 0
           Dim decBudgetCost As Decimal = 0

           Dim decHoursOpTotal As Decimal
           Dim decTimeTotal As Decimal
           Dim decBatchSize As Decimal = typRouting.BatchSize
           Dim decThisCost As Decimal

           '   Amounts are stored in time Hours Minutes Seconds - we want Hours and share of H

           For Each typRTOperation In typRouting.OperationLines

               decTimeTotal = typRTOperation.SetupHours
               decHoursOpTotal = typRTOperation.FabricationHours

               Dim decDirectHour As Decimal = typRTOperation._WorkCentreDirectHour
               Dim decOverHead As Decimal = typRTOperation._WorkCentreOverHead

               '   check that time is recorded in minutes (0, default) or hour and minutes (1), could affect the values...
               Dim clsDefaultValues As New clsDefaultValueVar(typConnection, "ROUTING_DETAILS")

               ' The flag is true when the ROUTING_TIME default matches the parameter whose
               ' NumField1 is 1. It is read again for each operation line.
               Dim boolMinutes As Boolean = Val(clsDefaultValues.GetValue("ROUTING_TIME", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsParamVar.GetValue(
                        typConnection, "ROUTING_TIME", "NumField1 = " & 1, CType(6, ManageParameters.ReturnTypes))

               If boolMinutes Then
                   '     Pass:
               Else
                   '   convert from HOURS and MINUTES to DECIMAL HOURS 
                   decTimeTotal /= 60
                   ' When the flag is false, both times are divided by 60. For example, 30 and 6
                   ' become 0.5 and 0.1.
                   decHoursOpTotal /= 60
               End If

               ' Setup is counted once and fabrication once per batch unit. With the values above
               ' and a batch size of 10, 0.5 + 0.1 × 10 = 1.5 hours.
               Dim decThisHours As Decimal = decTimeTotal + (decHoursOpTotal * decBatchSize)

               If boolMinutes Then
                   ' Hours are rounded to 2 places in one mode and 4 in the other.
                   decThisHours = gcmlFunction.RoundNumber(decThisHours, 2)
               Else
                   decThisHours = gcmlFunction.RoundNumber(decThisHours, 4)
               End If

               ' Cost is hours times the work centre's direct hourly rate. For example, 1.5 × 40 =
               ' 60.
               decThisCost = decThisHours * decDirectHour

               '   OVERHEAD
               decThisCost += decThisCost * (decOverHead / 100)

               ' Overhead is a percentage added on top, so 25 turns 60 into 75 before the final
               ' rounding call.
               decThisCost = gcmlFunction.RoundNumber(decThisCost, -1)

               decBudgetCost += decThisCost
               decBudgetHours += decThisHours

           Next

           ' Totals are assigned only after every line succeeds. After an error, the routing is
           ' returned with its previous budget values.
           typRouting.BudgetHours = decBudgetHours
           typRouting.BudgetAmount = decBudgetCost
       Catch ex As Exception
           _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
       End Try
       Return typRouting
   End Function

   End Class
