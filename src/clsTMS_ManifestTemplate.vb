' Keeps manifest templates in the TMS_ManifestTemplate table and turns them into real manifests. A
' template is read by GetTMS_Manifest, which builds SQL with GetSQL_TMS_Manifest and fills the
' object through Populate_TMS_Manifest. CreateManifest then moves the template's dates onto a
' target date, resets its identity and status, and checks its delivery runs with
' CheckListOfRunDates. Only after that does it save the copy through the base class's insert.
' AutoCreateManifestFromTemplate drives this for every row a database function returns and stamps
' each template that succeeds. Template inserts and updates run inside a transaction, unless the
' caller already owns one.
Imports System.Reflection
Imports AdvancedTextBox
Imports DBConnector

Public Class clsTMS_ManifestTemplate

	Inherits clsTMS_Manifest
	Implements iGetDetails

	Public Sub New()
	End Sub

	''' <summary>
	''' Returns True once every returned row has been tried, even if some creations failed; a query
	''' error or exception returns the default False. When the function returns no rows, the result
	''' is True and nothing is created. Each row must supply an ID and a ManifestDate column.
	''' </summary>
	Public Shared Function AutoCreateManifestFromTemplate(typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String
        Dim dstManifestTemplates As DataSet

        Dim lManifestTemplateID As Long
        Dim dtManifestDate As Date
        Dim bComplete As Boolean
        Dim iStatus As TrueFalseErrorType
        Dim tblManifestTemplates As DataTable

        Try

            sSQL = ""
            sSQL = "SELECT * from dbo.GetAutoCreateManifestTemplate()"

            ' The set-returning database function decides which templates are due and on which
            ' date; this method does no date selection of its own.
            dstManifestTemplates = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty gives three outcomes: Error, True for no rows, or anything else for
            ' rows present. Only the last case sets bComplete and lets the loop run.
            iStatus = typConnection.dbcConnector.DatasetIsEmpty(dstManifestTemplates)
            Select Case iStatus
                Case TrueFalseErrorType.Error
                    'Error has occured
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                               typConnection.dbcConnector.GetErrorException,
                                                               MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    'No rows
                Case Else
                    'OK
                    bComplete = True
            End Select

            If bComplete Then

                tblManifestTemplates = dstManifestTemplates.Tables(0)
                For row = 0 To tblManifestTemplates.Rows.Count - 1

                    ' Val turns the ID text into a number, so a non-numeric or empty ID becomes 0.
                    lManifestTemplateID = Val(tblManifestTemplates.Rows(row)("ID").ToString())

                    ' ManifestDate is cast straight to Date, so a null here throws and the outer
                    ' Catch ends the whole run, leaving later rows unprocessed.
                    dtManifestDate = tblManifestTemplates.Rows(row)("ManifestDate")

                    ' The template is stamped only when its manifest was saved, so a failed
                    ' creation leaves that template's LastAutoCreated unchanged.
                    If CreateManifest(lManifestTemplateID, dtManifestDate, typConnection) Then

                        'need to update last auto create date on template
                        Call UpdateLastAutoCreated(Val(tblManifestTemplates.Rows(row)("ID").ToString()), typConnection)

                    End If

                Next
                tblManifestTemplates = Nothing

            End If

            ' Reached after the loop whether or not any manifest was created, which is why the
            ' result only reports that the run completed.
            AutoCreateManifestFromTemplate = True

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                       ex,
                                                       MsgBoxStyle.Critical)
        End Try

    End Function

	''' <summary>
	''' Sets LastAutoCreated to the database server's current time through getdate(), not the client
	''' clock. Returns the ExecSQL result, or False if an exception is raised.
	''' </summary>
	Private Shared Function UpdateLastAutoCreated(ByVal lManifestTemplateID As Long, typConnection As clsConnectionVars) As Boolean

		Dim bReturn As Boolean = False
		Dim sSQL As String

		Try

			sSQL = ""
			sSQL = "UPDATE TMS_ManifestTemplate SET LastAutoCreated = getdate() WHERE ID = " & lManifestTemplateID
			bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		Return (bReturn)

	End Function

	''' <summary>
	''' Batch overload that tries each template ID for the same date and returns how many manifests
	''' were saved. For example, three IDs where two succeed give 2, and an empty list gives 0. Each
	''' ID runs as a separate CreateManifest call with its own transaction.
	''' </summary>
	Public Shared Function CreateManifest(typManifestTemplateIDs As List(Of Long), dteManifestDate As Date,
					 typConnection As clsConnectionVars) As Long

		Dim bReturn As Long = 0
		Dim lTotalSaved As Long

		Try

			lTotalSaved = 0

			For Each lManifestTemplateID As Long In typManifestTemplateIDs

				If CreateManifest(lManifestTemplateID, dteManifestDate, typConnection) Then
					lTotalSaved += 1
				End If

			Next

			' The count is copied only after the loop finishes, so an exception partway through
			' returns 0 even if some manifests were already saved.
			bReturn = lTotalSaved

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		Return (bReturn)

	End Function

	''' <summary>
	''' Builds a new manifest from one template for dteManifestDate and returns True when it is
	''' saved. On success the new ID is written back through lManifestID; otherwise the caller's
	''' value is left as it was. bWithinTxn is handed to the base insert, so with True the caller
	''' must begin, commit or roll back. bPresetEstimateStartDate picks how the template's dates are
	''' moved onto the target date.
	''' </summary>
	Public Shared Function CreateManifest(lManifestTemplateID As Long, dteManifestDate As Date,
		 typConnection As clsConnectionVars, Optional ByRef lManifestID As Long = -1,
		 Optional bWithinTxn As Boolean = False, Optional ByVal bPresetEstimateStartDate As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Dim typManifestTemplate As cls_TMS_Manifest
        Dim dteTempDateStore As Date
        Dim bWithinAllowableDate As Boolean = True

        Try

            ' An unknown ID yields an empty template object rather than Nothing, so the following
            ' steps run on default values.
            typManifestTemplate = GetTMS_Manifest(lManifestTemplateID, typConnection)

            With typManifestTemplate
                ' Clearing ID and ManifestNumber makes the copy a new record; the base insert
                ' fills the ID back in, and the auto number supplies a fresh manifest number.
                .ID = 0
                .ManifestNumber = ""
                If bPresetEstimateStartDate = True Then
                    ' The finish keeps the template's gap from start to finish, counted in
                    ' calendar days, and then takes the finish's own hour and minute. For
                    ' example, a start of day 1 at 08:00 and a finish of day 3 at 17:00 give Days
                    ' = 2, so the finish becomes the manifest date plus 2 days at 17:00; a start
                    ' at 22:00 and a finish at 06:00 the next day give 1. This line
                    ' must run before the next one, because it reads EstStartDateTime before that
                    ' line overwrites it.
                    .EstFinishDateTime = dteManifestDate.AddDays((.EstFinishDateTime.Date - .EstStartDateTime.Date).Days).AddHours(.EstFinishDateTime.Hour).AddMinutes(.EstFinishDateTime.Minute)
                    ' The start keeps the template's hour and minute on the manifest date. For
                    ' example, a manifest date of day 10 at midnight and a template start at 08:30
                    ' give day 10 at 08:30. Any time already in dteManifestDate is added on top.
                    .EstStartDateTime = dteManifestDate.AddHours(.EstStartDateTime.Hour).AddMinutes(.EstStartDateTime.Minute)
                    .DateEntered = dteManifestDate
                Else
                    ' This branch measures each estimated date from the template's DateEntered in
                    ' calendar days and applies that offset to the manifest date. For example,
                    ' DateEntered on day 1, a start on day 2 at 08:00 and a manifest date of day
                    ' 10 give an offset of 1, so the start becomes day 11 at 08:00.
                    dteTempDateStore = dteManifestDate.AddDays(DateDiff(DateInterval.Day, .DateEntered, .EstStartDateTime))
                    ' Rebuilding the Date from parts keeps only hour and minute from the template
                    ' and sets seconds to 0, whatever time the manifest date carried.
                    .EstStartDateTime = New Date(dteTempDateStore.Year, dteTempDateStore.Month, dteTempDateStore.Day, .EstStartDateTime.Hour, .EstStartDateTime.Minute, 0)
                    ' The finish uses the same DateEntered offset rule. A finish on day 3 at 17:00
                    ' with DateEntered on day 1 and manifest date day 10 becomes day 12 at 17:00.
                    dteTempDateStore = dteManifestDate.AddDays(DateDiff(DateInterval.Day, .DateEntered, .EstFinishDateTime))
                    dteTempDateStore = New Date(dteTempDateStore.Year, dteTempDateStore.Month, dteTempDateStore.Day, .EstFinishDateTime.Hour, .EstFinishDateTime.Minute, 0)
                    .EstFinishDateTime = dteTempDateStore
                    ' DateEntered must be overwritten last, because both offsets above are
                    ' measured from the template's original DateEntered.
                    .DateEntered = dteManifestDate
                End If
                ' The new manifest's status comes from the MANIFEST_STATUS parameter through
                ' GetID, not from the template's own StatusID.
                .StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ManageParameters.ReturnTypes.NumField1, False)
                .LastUpdated = Now()

                ' A status below 1 means the parameter could not be resolved. The user is warned
                ' with the Proposed status name, and the method returns False before anything is
                ' saved.
                If .StatusID < 1 Then
                    Call typConnection.chlHandler.MLMsg_Handler("clsManifestTemplate_1",
                                                     MsgBoxStyle.Exclamation,
                                                     {e_ManifestStatus.Proposed.ToString})
                    Exit Function
                End If

                ' Delivery runs are loaded from the run template table for this template ID and
                ' attached to the copy, so the insert saves them with the new manifest.
                .DeliveryRuns = clsTMS_ManifestDeliveryRunTemplate.GetDeliveryRuns(lManifestTemplateID, typConnection)

            End With

            ' A template with no delivery runs skips the availability check entirely and goes
            ' straight to the insert.
            If typManifestTemplate.DeliveryRuns.Count > 0 And bWithinAllowableDate = True Then
                ' The manifest is refused only when none of its runs has a schedule date on the
                ' estimated start day. If at least one matches, the insert goes ahead.
                If CheckListOfRunDates(typConnection, typManifestTemplate.DeliveryRuns, typManifestTemplate.EstStartDateTime, False) = 0 Then
                    Return (False)
                End If
            End If

            bReturn = clsTMS_Manifest.InsertTMS_Manifest(typManifestTemplate, typConnection, bWithinTxn, True)

            If bReturn = True Then
                lManifestID = typManifestTemplate.ID
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                    ex,
                                                    MsgBoxStyle.Critical)
        End Try

        ' Any exception raised above leaves bReturn False, so no manifest ID is written back in
        ' that case.
        CreateManifest = bReturn

    End Function

	''' <summary>
	''' Counts how many runs have their next available schedule date on the same calendar day as
	''' EstStartDateTime. For example, three runs where two are next scheduled that day give 2, and
	''' an empty list gives 0. If an exception is raised partway through, the count reached so far
	''' is returned.
	''' </summary>
	Public Shared Function CheckListOfRunDates(typConnection As clsConnectionVars, lstDeliveryRuns As List(Of cls_TMS_ManifestDeliveryRun),
				EstStartDateTime As Date, Optional bUseDefaultWarehouse As Boolean = False) As Integer

		Dim iReturn As Integer = 0
		Dim dtRDate As Date

		Try

			' The count starts at the list size and drops by one for each run that does not match.
			iReturn = lstDeliveryRuns.Count

			For Each typDeliveryRun As cls_TMS_ManifestDeliveryRun In lstDeliveryRuns
				Dim lWarehouseID As Long = 0
				' With bUseDefaultWarehouse, each run's depot is looked up and its first warehouse
				' is passed on. Otherwise a warehouse ID of 0 goes to the schedule lookup.
				If bUseDefaultWarehouse Then
					lWarehouseID = GetWarehouseIDByDepot(clsDeliveryRun.GetDeliveryRun(typDeliveryRun.DeliveryRunID, typConnection).DepotID, typConnection)
				End If

				dtRDate = clsDeliveryRun.GetNextAvailScheduleDate(typDeliveryRun.DeliveryRunID, EstStartDateTime, typConnection, lWarehouseID)
				' Both sides are formatted as dates only, so the times are ignored. A next date of
				' day 5 at 14:00 matches a start of day 5 at 08:00.
				If Format(dtRDate.Date, "yyyy/MM/dd") <> Format(EstStartDateTime, "yyyy/MM/dd") Then
					iReturn -= 1
				End If
			Next

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
												ex,
												MsgBoxStyle.Critical)
		End Try

		Return (iReturn)

	End Function

	''' <summary>
	''' Maps row lRow (the first row by default) of the first table onto a new template object. On a
	''' dataset error or an empty dataset it returns the blank object. Only the date columns and
	''' AutoCreate dates are checked for DBNull. A null in any other directly cast column throws,
	''' and the half-filled object is returned after the error is reported.
	''' </summary>
	Public Shared Function Populate_TMS_Manifest(ByVal dstDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Manifest

		Dim myDataRow As DataRow
		Dim typManifestTemplate As New cls_TMS_ManifestTemplate
		Dim iStatus As TrueFalseErrorType

		Try

			iStatus = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
			Select Case iStatus
				Case TrueFalseErrorType.Error
					'Error has occured
					Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
															   typConnection.dbcConnector.GetErrorException,
															   MsgBoxStyle.Critical)
					Return (typManifestTemplate)
				Case TrueFalseErrorType.True
					'No rows
					Return (typManifestTemplate)
			End Select

			' lRow is not range-checked, so an index past the last row throws and is caught below.
			myDataRow = dstDataset.Tables(0).Rows(lRow)

			With typManifestTemplate

				.ID = myDataRow("ID")
				.ManifestNumber = myDataRow("ManifestNumber").ToString
				If IsDBNull(myDataRow("DateEntered")) = False Then
					.DateEntered = myDataRow("DateEntered")
				End If
				.FromDepotID = myDataRow("FromDepotID")
				.ToDepotID = myDataRow("ToDepotID")
				.StatusID = myDataRow("StatusID")
				If IsDBNull(myDataRow("EstStartDateTime")) = False Then
					.EstStartDateTime = myDataRow("EstStartDateTime")
				End If
				If IsDBNull(myDataRow("EstFinishDateTime")) = False Then
					.EstFinishDateTime = myDataRow("EstFinishDateTime")
				End If
				If IsDBNull(myDataRow("ActStartDateTime")) = False Then
					.ActStartDateTime = myDataRow("ActStartDateTime")
				End If
				If IsDBNull(myDataRow("ActFinishDateTime")) = False Then
					.ActFinishDateTime = myDataRow("ActFinishDateTime")
				End If
				.StartOdometer = myDataRow("StartOdometer")
				.FinishOdometer = myDataRow("FinishOdometer")
				.RouteCodeID = myDataRow("RouteCodeID")
				.VehicleTypeID = myDataRow("VehicleTypeID")
				.LoadTypeID = myDataRow("LoadTypeID")
				.LoadedBy = myDataRow("LoadedBy").ToString
				.SealNumber = myDataRow("SealNumber").ToString
				.DriverID = myDataRow("DriverID")
				.DebtorID = myDataRow("DebtorID")
				.FleetID = myDataRow("FleetID")
				.TruckID = myDataRow("TruckID")
				.SubcontractorID = myDataRow("SubcontractorID")
				.SubcontractorRegNo = myDataRow("SubcontractorRegNo").ToString
				.SubcontractorInvoiceRef = myDataRow("SubcontractorInvoiceRef").ToString
				.SubcontractorCost = myDataRow("SubcontractorCost")
				.CarrierID = myDataRow("CarrierID")
				.Vessel = myDataRow("Vessel").ToString
				.CarrierInvoiceRef = myDataRow("CarrierInvoiceRef").ToString
				.CarrierCost = myDataRow("CarrierCost")
				.Note = myDataRow("Note").ToString

				.ManifestKilometres = myDataRow("ManifestKilometres")
				.ManifestHours = myDataRow("ManifestHours")

				If IsDBNull(myDataRow("LastUpdated")) = False Then
					.LastUpdated = myDataRow("LastUpdated")
				End If

				.FromLocationType = myDataRow("FromLocationType")
				.ToLocationType = myDataRow("ToLocationType")
				' Val of the text form turns a null FinancialStatusID into 0 instead of throwing,
				' unlike the plain casts around it.
				.FinancialStatusID = Val(myDataRow("FinancialStatusID").ToString)
				.OverrideCarrierCost = myDataRow("OverrideCarrierCost")

				.OverrideSubCost = myDataRow("OverrideSubCost")

				.CarrierInvoiceID = myDataRow("CarrierInvoiceID")
				.DeliveryRunID = myDataRow("DeliveryRunID")
				' _PrevStatusID records the status as loaded, so later code can tell whether
				' StatusID was changed after reading.
				._PrevStatusID = .StatusID

				.Pickup_Monday = myDataRow("Pickup_Monday")
				.Pickup_Tuesday = myDataRow("Pickup_Tuesday")
				.Pickup_Wednesday = myDataRow("Pickup_Wednesday")
				.Pickup_Thursday = myDataRow("Pickup_Thursday")
				.Pickup_Friday = myDataRow("Pickup_Friday")
				.Pickup_Saturday = myDataRow("Pickup_Saturday")
				.Pickup_Sunday = myDataRow("Pickup_Sunday")

				.AutoCreate = myDataRow("AutoCreate")

				.AutoCreate_DaysPriorToPickup = myDataRow("AutoCreate_DaysPriorToPickup")

				If IsDBNull(myDataRow("AutoCreate_EndDate")) = False Then
					.AutoCreate_EndDate = myDataRow("AutoCreate_EndDate")
				End If

				' Start and end auto-create dates stay at their default values when the columns
				' are null.
				If IsDBNull(myDataRow("AutoCreate_StartDate")) = False Then .AutoCreate_StartDate = myDataRow("AutoCreate_StartDate")

				.Code = myDataRow("Code")
				.Description = myDataRow("Description")

			End With

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		Populate_TMS_Manifest = typManifestTemplate

	End Function

	''' <summary>
	''' Builds a prefix from the first letter of the from-depot code, upper-cased, with an extra L
	''' when both ends are the same depot. For example, a depot code starting with n gives NL for a
	''' same-depot template and N otherwise. The prefix goes to GenerateNumber under the
	''' MANIFEST_TEMPLATE key. On an exception, an empty string is returned.
	''' </summary>
	Private Shared Function GetSQL_ManifestNo(typManifest As cls_TMS_Manifest,
				typConnection As clsConnectionVars) As String

		Dim sReturn As String = ""
		Dim sPrefix As String = ""

		Try

			With typManifest

				' The prefix is read from _FromDepotCode, so the depot lookups must already be
				' filled in on the object.
				If .FromDepotID = .ToDepotID Then
					sPrefix = Left(._FromDepotCode, 1).ToUpper & "L"
				Else
					sPrefix = Left(._FromDepotCode, 1).ToUpper
				End If
				sReturn = clsCommonFunctions.GenerateNumber(typConnection, "MANIFEST_TEMPLATE", sPrefix, "", False, "", 0, False)

			End With

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		Return (sReturn.ToString)

	End Function

	''' <summary>
	''' Returns the SELECT over TMS_ManifestTemplate with sCondition appended exactly as given.
	''' Callers therefore pass the full WHERE clause, and any values inside it must already be
	''' SQL-escaped.
	''' </summary>
	Public Shared Function GetSQL_TMS_Manifest(ByVal sCondition As String, typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [ManifestNumber] "
			sSQL = sSQL & ", [DateEntered] "
			sSQL = sSQL & ", [FromDepotID] "
			sSQL = sSQL & ", [ToDepotID] "
			sSQL = sSQL & ", [StatusID] "
			sSQL = sSQL & ", [EstStartDateTime] "
			sSQL = sSQL & ", [EstFinishDateTime] "
			sSQL = sSQL & ", [ActStartDateTime] "
			sSQL = sSQL & ", [ActFinishDateTime] "
			sSQL = sSQL & ", [StartOdometer] "
			sSQL = sSQL & ", [FinishOdometer] "
			sSQL = sSQL & ", [RouteCodeID] "
			sSQL = sSQL & ", [VehicleTypeID] "
			sSQL = sSQL & ", [LoadTypeID] "
			sSQL = sSQL & ", [LoadedBy] "
			sSQL = sSQL & ", [SealNumber] "
			sSQL = sSQL & ", [DriverID] "
			sSQL = sSQL & ", [FleetID] "
			sSQL = sSQL & ", [TruckID] "
			sSQL = sSQL & ", [SubcontractorID] "
			sSQL = sSQL & ", [SubcontractorRegNo] "
			sSQL = sSQL & ", [SubcontractorInvoiceRef] "
			sSQL = sSQL & ", [SubcontractorCost] "
			sSQL = sSQL & ", [CarrierID] "
			sSQL = sSQL & ", [Vessel] "
			sSQL = sSQL & ", [CarrierInvoiceRef] "
			sSQL = sSQL & ", [CarrierCost] "
			sSQL = sSQL & ", [Note] "
			sSQL = sSQL & ", [UserDef1] "
			sSQL = sSQL & ", [UserDef2] "
			sSQL = sSQL & ", [ManifestKilometres] "
			sSQL = sSQL & ", [ManifestHours] "
			sSQL = sSQL & ", [LastUpdated] "
			sSQL = sSQL & ", [FromLocationType] "
			sSQL = sSQL & ", [ToLocationType] "
			sSQL = sSQL & ", [FinancialStatusID] "
			sSQL = sSQL & ", [OverrideCarrierCost] "
			sSQL = sSQL & ", [OverrideSubCost] "
			sSQL = sSQL & ", [TotalCosts] "
			sSQL = sSQL & ", [CarrierInvoiceID] "
			sSQL = sSQL & ", [DeliveryRunID] "
			sSQL = sSQL & ", [DebtorID] "

			sSQL = sSQL & ", [Pickup_Monday] "
			sSQL = sSQL & ", [Pickup_Tuesday] "
			sSQL = sSQL & ", [Pickup_Wednesday] "
			sSQL = sSQL & ", [Pickup_Thursday] "
			sSQL = sSQL & ", [Pickup_Friday] "
			sSQL = sSQL & ", [Pickup_Saturday] "
			sSQL = sSQL & ", [Pickup_Sunday] "
			sSQL = sSQL & ", [AutoCreate] "
			sSQL = sSQL & ", [AutoCreate_StartDate] "
			sSQL = sSQL & ", [AutoCreate_EndDate] "
			sSQL = sSQL & ", [AutoCreate_DaysPriorToPickup] "
			sSQL = sSQL & ", [Code] "
			sSQL = sSQL & ", [Description] "

			' The FROM text ends in a space, so a condition without its own leading space still
			' joins correctly.
			sSQL = sSQL & " FROM [TMS_ManifestTemplate] "
			sSQL = sSQL & sCondition

		Catch ex As Exception
			' On an exception the result becomes a call to LogCriticalError rather than a
			' half-built SELECT. Whoever runs the returned text then logs instead of querying.
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		GetSQL_TMS_Manifest = sSQL

	End Function

	''' <summary>
	''' Builds one UPDATE for the row whose ID matches the object, with strings passed through
	''' Str2SQL and dates through Date2SQL. Numbers and booleans are added as their plain text.
	''' </summary>
	Public Shared Function GetSQL_Update_TMS_Manifest(ByVal typTMS_Manifest As cls_TMS_ManifestTemplate, typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typTMS_Manifest

				sSQL = " UPDATE [TMS_ManifestTemplate] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [ManifestNumber] = " & typConnection.dbcConnector.Str2SQL(.ManifestNumber)
				sSQL = sSQL & ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
				sSQL = sSQL & ", [FromDepotID] = " & .FromDepotID
				sSQL = sSQL & ", [ToDepotID] = " & .ToDepotID
				sSQL = sSQL & ", [StatusID] = " & .StatusID
				sSQL = sSQL & ", [EstStartDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstStartDateTime)
				sSQL = sSQL & ", [EstFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstFinishDateTime)
				sSQL = sSQL & ", [ActStartDateTime] = " & typConnection.dbcConnector.Date2SQL(.ActStartDateTime)
				sSQL = sSQL & ", [ActFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(.ActFinishDateTime)
				sSQL = sSQL & ", [StartOdometer] = " & .StartOdometer
				sSQL = sSQL & ", [FinishOdometer] = " & .FinishOdometer
				sSQL = sSQL & ", [RouteCodeID] = " & .RouteCodeID
				sSQL = sSQL & ", [VehicleTypeID] = " & .VehicleTypeID
				sSQL = sSQL & ", [LoadTypeID] = " & .LoadTypeID
				sSQL = sSQL & ", [LoadedBy] = " & typConnection.dbcConnector.Str2SQL(.LoadedBy)
				sSQL = sSQL & ", [SealNumber] = " & typConnection.dbcConnector.Str2SQL(.SealNumber)
				sSQL = sSQL & ", [DriverID] = " & .DriverID
				sSQL = sSQL & ", [DebtorID] = " & .DebtorID
				sSQL = sSQL & ", [FleetID] = " & .FleetID
				sSQL = sSQL & ", [TruckID] = " & .TruckID
				sSQL = sSQL & ", [SubcontractorID] = " & .SubcontractorID
				sSQL = sSQL & ", [SubcontractorRegNo] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorRegNo)
				sSQL = sSQL & ", [SubcontractorInvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorInvoiceRef)
				sSQL = sSQL & ", [SubcontractorCost] = " & .SubcontractorCost
				sSQL = sSQL & ", [CarrierID] = " & .CarrierID
				sSQL = sSQL & ", [Vessel] = " & typConnection.dbcConnector.Str2SQL(.Vessel)
				sSQL = sSQL & ", [CarrierInvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.CarrierInvoiceRef)
				sSQL = sSQL & ", [CarrierCost] = " & .CarrierCost
				sSQL = sSQL & ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
				sSQL = sSQL & ", [ManifestKilometres] = " & .ManifestKilometres
				sSQL = sSQL & ", [ManifestHours] = " & .ManifestHours
				sSQL = sSQL & ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
				sSQL = sSQL & ", [FromLocationType] = " & .FromLocationType
				sSQL = sSQL & ", [ToLocationType] = " & .ToLocationType

				' FinancialStatusID and CarrierInvoiceID are not in this SET list, so an update
				' leaves their stored values as they were.
				sSQL = sSQL & ", [OverrideCarrierCost] = " & .OverrideCarrierCost

				sSQL = sSQL & ", [OverrideSubCost] = " & .OverrideSubCost
				sSQL = sSQL & ", [TotalCosts] = " & .TotalCosts
				sSQL = sSQL & ", [DeliveryRunID] = " & .DeliveryRunID

				sSQL = sSQL & ", [Pickup_Monday] = " & .Pickup_Monday
				sSQL = sSQL & ", [Pickup_Tuesday] = " & .Pickup_Tuesday
				sSQL = sSQL & ", [Pickup_Wednesday] = " & .Pickup_Wednesday
				sSQL = sSQL & ", [Pickup_Thursday] = " & .Pickup_Thursday
				sSQL = sSQL & ", [Pickup_Friday] = " & .Pickup_Friday
				sSQL = sSQL & ", [Pickup_Saturday] = " & .Pickup_Saturday
				sSQL = sSQL & ", [Pickup_Sunday] = " & .Pickup_Sunday

				sSQL = sSQL & ", [AutoCreate] = " & .AutoCreate
				sSQL = sSQL & ", [AutoCreate_StartDate] = " & typConnection.dbcConnector.Date2SQL(.AutoCreate_StartDate)
				sSQL = sSQL & ", [AutoCreate_EndDate] = " & typConnection.dbcConnector.Date2SQL(.AutoCreate_EndDate)
				sSQL = sSQL & ", [AutoCreate_DaysPriorToPickup] = " & .AutoCreate_DaysPriorToPickup
				sSQL = sSQL & ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

				' The key is the object's ID. An ID that matches no row makes the statement change
				' nothing, rather than fail.
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID

			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		GetSQL_Update_TMS_Manifest = sSQL

	End Function

	Public Shared Function GetSQL_Insert_TMS_Manifest(ByVal typTMS_Manifest As cls_TMS_ManifestTemplate, typConnection As clsConnectionVars, Optional bUseAutoNo As Boolean = True) As String

		Dim sSQL As String = ""

		Try

			With typTMS_Manifest

				sSQL = " DECLARE @ManifestNo AS VARCHAR(50) "
				If bUseAutoNo Then
					' GenerateNumber's result is placed inside parentheses as the right side of
					' SET, so it has to be a valid SQL expression rather than a finished number.
					sSQL = sSQL & " SET @ManifestNo = (" & GetSQL_ManifestNo(typTMS_Manifest, typConnection) & ")"
				Else
					sSQL = sSQL & " SET @ManifestNo = " & typConnection.dbcConnector.Str2SQL(.ManifestNumber)
				End If

				' The column list and the VALUES list below are matched only by position. Adding
				' or moving a column in one means making the same change in the other.
				sSQL = sSQL & " INSERT INTO [TMS_ManifestTemplate] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [ManifestNumber] "
				sSQL = sSQL & ", [DateEntered] "
				sSQL = sSQL & ", [FromDepotID] "
				sSQL = sSQL & ", [ToDepotID] "
				sSQL = sSQL & ", [StatusID] "
				sSQL = sSQL & ", [EstStartDateTime] "
				sSQL = sSQL & ", [EstFinishDateTime] "
				sSQL = sSQL & ", [ActStartDateTime] "
				sSQL = sSQL & ", [ActFinishDateTime] "
				sSQL = sSQL & ", [StartOdometer] "
				sSQL = sSQL & ", [FinishOdometer] "
				sSQL = sSQL & ", [RouteCodeID] "
				sSQL = sSQL & ", [VehicleTypeID] "
				sSQL = sSQL & ", [LoadTypeID] "
				sSQL = sSQL & ", [LoadedBy] "
				sSQL = sSQL & ", [SealNumber] "
				sSQL = sSQL & ", [DriverID] "
				sSQL = sSQL & ", [DebtorID] "
				sSQL = sSQL & ", [FleetID] "
				sSQL = sSQL & ", [TruckID] "
				sSQL = sSQL & ", [SubcontractorID] "
				sSQL = sSQL & ", [SubcontractorRegNo] "
				sSQL = sSQL & ", [SubcontractorInvoiceRef] "
				sSQL = sSQL & ", [SubcontractorCost] "
				sSQL = sSQL & ", [CarrierID] "
				sSQL = sSQL & ", [Vessel] "
				sSQL = sSQL & ", [CarrierInvoiceRef] "
				sSQL = sSQL & ", [CarrierCost] "
				sSQL = sSQL & ", [Note] "
				sSQL = sSQL & ", [ManifestKilometres] "
				sSQL = sSQL & ", [ManifestHours] "
				sSQL = sSQL & ", [LastUpdated] "
				sSQL = sSQL & ", [FromLocationType] "
				sSQL = sSQL & ", [ToLocationType] "
				sSQL = sSQL & ", [FinancialStatusID] "
				sSQL = sSQL & ", [OverrideCarrierCost] "
				sSQL = sSQL & ", [OverrideSubCost] "
				sSQL = sSQL & ", [TotalCosts] "
				sSQL = sSQL & ", [DeliveryRunID] "

				sSQL = sSQL & ", [Pickup_Monday] "
				sSQL = sSQL & ", [Pickup_Tuesday] "
				sSQL = sSQL & ", [Pickup_Wednesday] "
				sSQL = sSQL & ", [Pickup_Thursday] "
				sSQL = sSQL & ", [Pickup_Friday] "
				sSQL = sSQL & ", [Pickup_Saturday] "
				sSQL = sSQL & ", [Pickup_Sunday] "
				sSQL = sSQL & ", [AutoCreate] "
				sSQL = sSQL & ", [AutoCreate_StartDate] "
				sSQL = sSQL & ", [AutoCreate_EndDate] "
				sSQL = sSQL & ", [AutoCreate_DaysPriorToPickup] "
				sSQL = sSQL & ", [Code] "
				sSQL = sSQL & ", [Description] "

				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				' The first value is the variable set above, not a literal, so the number is
				' worked out inside the same batch as the insert.
				sSQL = sSQL & "  @ManifestNo "
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateEntered)
				sSQL = sSQL & ", " & .FromDepotID
				sSQL = sSQL & ", " & .ToDepotID
				sSQL = sSQL & ", " & .StatusID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EstStartDateTime)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EstFinishDateTime)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActStartDateTime)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActFinishDateTime)
				sSQL = sSQL & ", " & .StartOdometer
				sSQL = sSQL & ", " & .FinishOdometer
				sSQL = sSQL & ", " & .RouteCodeID
				sSQL = sSQL & ", " & .VehicleTypeID
				sSQL = sSQL & ", " & .LoadTypeID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.LoadedBy)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SealNumber)
				sSQL = sSQL & ", " & .DriverID
				sSQL = sSQL & ", " & .DebtorID
				sSQL = sSQL & ", " & .FleetID
				sSQL = sSQL & ", " & .TruckID
				sSQL = sSQL & ", " & .SubcontractorID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SubcontractorRegNo)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SubcontractorInvoiceRef)
				sSQL = sSQL & ", " & .SubcontractorCost
				sSQL = sSQL & ", " & .CarrierID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Vessel)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CarrierInvoiceRef)
				sSQL = sSQL & ", " & .CarrierCost
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Note)
				sSQL = sSQL & ", " & .ManifestKilometres
				sSQL = sSQL & ", " & .ManifestHours
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
				sSQL = sSQL & ", " & .FromLocationType
				sSQL = sSQL & ", " & .ToLocationType
				sSQL = sSQL & ", " & .FinancialStatusID
				sSQL = sSQL & ", " & .OverrideCarrierCost
				sSQL = sSQL & ", " & .OverrideSubCost
				sSQL = sSQL & ", " & .TotalCosts
				sSQL = sSQL & ", " & .DeliveryRunID

				sSQL = sSQL & ", " & .Pickup_Monday
				sSQL = sSQL & ", " & .Pickup_Tuesday
				sSQL = sSQL & ", " & .Pickup_Wednesday
				sSQL = sSQL & ", " & .Pickup_Thursday
				sSQL = sSQL & ", " & .Pickup_Friday
				sSQL = sSQL & ", " & .Pickup_Saturday
				sSQL = sSQL & ", " & .Pickup_Sunday
				sSQL = sSQL & ", " & .AutoCreate
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.AutoCreate_StartDate)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.AutoCreate_EndDate)
				sSQL = sSQL & ", " & .AutoCreate_DaysPriorToPickup
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Code)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)

				sSQL = sSQL & " ) "


			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		GetSQL_Insert_TMS_Manifest = sSQL

	End Function

	''' <summary>
	''' Returns True when another template already uses sCode. Pass the record's own ID as lExceptID
	''' when editing, so it does not match itself. A query error or exception returns False, the
	''' same as not found.
	''' </summary>
	Public Shared Function IsExist_ManifestTemplate(ByVal sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean

		Dim bReturn As Boolean = False
		Dim sSQL As String = ""

		Try

			Dim dstItems As DataSet
			Dim iStatus As TrueFalseErrorType
			sSQL = GetSQL_TMS_Manifest(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)
			dstItems = typConnection.dbcConnector.GetDataSet(sSQL)
			iStatus = typConnection.dbcConnector.DatasetIsEmpty(dstItems)
			Select Case iStatus
				Case TrueFalseErrorType.Error
					'Error has occured
					Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
															   typConnection.dbcConnector.GetErrorException,
															   MsgBoxStyle.Critical)
					Return (False)
				Case TrueFalseErrorType.True
					'No rows
					Return (False)
				Case Else
					'OK
					Return (True)
			End Select

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		IsExist_ManifestTemplate = bReturn

	End Function

	''' <summary>
	''' Returns True when another template, other than lExceptID, already uses the delivery run. A
	''' run ID of 0 is never treated as in use. A query error, an exception, or falling out of the
	''' Try all return True, so only a clean empty result gives False.
	''' </summary>
	Public Shared Function IsExist_DeliveryRun(ByVal lDeliveryRunID As Long, lExceptID As Long, typConnection As clsConnectionVars) As Boolean

		Dim sSQL As String = ""

		Try

			If lDeliveryRunID = 0 Then
				Return (False)
			End If

			Dim dstItems As DataSet
			Dim iStatus As TrueFalseErrorType
			sSQL = GetSQL_TMS_Manifest("WHERE DeliveryRunID = " & lDeliveryRunID & " AND [ID] <> " & lExceptID, typConnection)
			dstItems = typConnection.dbcConnector.GetDataSet(sSQL)
			iStatus = typConnection.dbcConnector.DatasetIsEmpty(dstItems)
			Select Case iStatus
				Case TrueFalseErrorType.Error
					'Error has occured
					Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
															   typConnection.dbcConnector.GetErrorException,
															   MsgBoxStyle.Critical)
					Return (True)
				Case TrueFalseErrorType.True
					'No rows
					Return (False)
				Case Else
					'OK
					Return (True)
			End Select

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		IsExist_DeliveryRun = (True)

	End Function

	''' <summary>
	''' Updates the template row and then saves its delivery runs. Fleet rows are not saved here.
	''' When bWithinTxn is False, this method begins the transaction, commits it on success, and
	''' rolls it back and reports on any failure. When True, the caller keeps control of the
	''' transaction and this method never commits or rolls back.
	''' </summary>
	Public Shared Function UpdateTMS_Manifest(ByVal typTMS_Manifest As cls_TMS_ManifestTemplate, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

		Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try


            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction = False Then
                    Return (False)
                End If
            End If

            sSQL = GetSQL_Update_TMS_Manifest(typTMS_Manifest, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Delivery runs are saved only after the main update succeeds, so a failed update
            ' never leaves run rows changed alone.
            If bReturn Then
                bReturn = clsTMS_ManifestDeliveryRunTemplate.SaveDeliveryRuns(typTMS_Manifest, typConnection)
            End If

            ' A failed commit also leads to the rollback and error report below, because bReturn
            ' takes the commit result.
            If bWithinTxn = False Then
                If bReturn = True Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If
                If bReturn = False Then
                    Call typConnection.dbcConnector.RollbackTransaction
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                            typConnection.dbcConnector.GetErrorException,
                            MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            If bWithinTxn = False Then
                Call typConnection.dbcConnector.RollbackTransaction
            End If
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                 ex,
                                 MsgBoxStyle.Critical)
        End Try

        UpdateTMS_Manifest = bReturn

    End Function

	''' <summary>
	''' Inserts the template, reads the new identity into the object's ID, then saves its fleet and
	''' delivery runs. Each step runs only if the previous one succeeded. Transaction ownership
	''' follows bWithinTxn in the same way as UpdateTMS_Manifest. bUseAutoNo is passed through to
	''' choose how the manifest number is set.
	''' </summary>
	Public Shared Function InsertTMS_Manifest(ByVal typTMS_Manifest As cls_TMS_ManifestTemplate, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False, Optional bUseAutoNo As Boolean = True) As Boolean

		Dim bReturn As Boolean = False
		Dim sSQL As String = ""

		Try

			If bWithinTxn = False Then
				If typConnection.dbcConnector.BeginTransaction = False Then
					Return (False)
				End If
			End If

			sSQL = GetSQL_Insert_TMS_Manifest(typTMS_Manifest, typConnection, bUseAutoNo)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			' The identity is read straight after the insert and before the child saves. This way
			' the object handed to SaveManifestFleet and SaveDeliveryRuns carries the new ID.
			If bReturn Then
				typTMS_Manifest.ID = typConnection.dbcConnector.Identity
			End If

			If bReturn Then
                bReturn = clsTMS_ManifestFleetTemplate.SaveManifestFleet(typTMS_Manifest, typConnection)
            End If

			If bReturn Then
				bReturn = clsTMS_ManifestDeliveryRunTemplate.SaveDeliveryRuns(typTMS_Manifest, typConnection)
			End If

			If bWithinTxn = False Then

				If bReturn = True Then
					bReturn = typConnection.dbcConnector.CommitTransaction
				End If
				If bReturn = False Then
					Call typConnection.dbcConnector.RollbackTransaction
					Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
														   typConnection.dbcConnector.GetErrorException,
														   MsgBoxStyle.Critical)
				End If

			End If

		Catch ex As Exception
			' In a caller-owned transaction, nothing is rolled back here; the error is only
			' reported and False is returned.
			If bWithinTxn = False Then
				Call typConnection.dbcConnector.RollbackTransaction
			End If
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
												   ex,
												   MsgBoxStyle.Critical)
		End Try

		InsertTMS_Manifest = bReturn

	End Function

    ''' <summary>
    ''' Looks up a single template by ID through the search-clause overload. An unknown ID or an
    ''' error gives a blank object, never Nothing.
    ''' </summary>
    Public Shared Function GetTMS_Manifest(ByVal lManifestID As Long, typConnection As clsConnectionVars) As cls_TMS_ManifestTemplate

        Dim typManifest As New cls_TMS_ManifestTemplate

        Try

            typManifest = GetTMS_Manifest(" WHERE [ID] = " & lManifestID, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                   ex,
                                   MsgBoxStyle.Critical)
        End Try

        GetTMS_Manifest = typManifest

    End Function

    ''' <summary>
    ''' Runs GetSQL_TMS_Manifest with the given clause and keeps only the first row. It then fills
    ''' the related driver, truck, depot, load type, status and vehicle type values and the fleet.
    ''' When the query fails or finds nothing, the blank object is returned without those lookups or
    ''' fleet.
    ''' </summary>
    Public Shared Function GetTMS_Manifest(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_ManifestTemplate

		Dim typManifest As New cls_TMS_ManifestTemplate
		Dim sSQL As String = ""

        Try

            Dim dstItems As DataSet
            Dim iStatus As TrueFalseErrorType

            sSQL = GetSQL_TMS_Manifest(sSearchClause, typConnection)
            dstItems = typConnection.dbcConnector.GetDataSet(sSQL)
            iStatus = typConnection.dbcConnector.DatasetIsEmpty(dstItems)

            Select Case iStatus
                Case TrueFalseErrorType.Error
                    'Error has occured
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                           typConnection.dbcConnector.GetErrorException,
                                           MsgBoxStyle.Critical)
                    Return (typManifest)
                Case TrueFalseErrorType.True
                    'No rows
                    Return (typManifest)
            End Select

            ' The Populate helpers run after the row is mapped, because they work from the IDs the
            ' row just set. GetSQL_ManifestNo relies on the from-depot code they supply.
            typManifest = Populate_TMS_Manifest(dstItems, typConnection)

            With typManifest
                PopulateDriver(typManifest, typConnection)
                PopulateTruck(typManifest, typConnection)
                PopulateFromDepot(typManifest, typConnection)
                PopulateToDepot(typManifest, typConnection)
                PopulateLoadType(typManifest, typConnection)
                PopulateStatus(typManifest, typConnection)
                PopulateVehicleType(typManifest, typConnection)

                .ManifestFleet = clsTMS_ManifestFleetTemplate.GetManifestFleetClass(typManifest.ID, typConnection)

            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                   ex,
                                   MsgBoxStyle.Critical)
        End Try

		GetTMS_Manifest = typManifest

	End Function
	''' <summary>
	''' Looks a template up by ID, or by Code, and on a single match writes ID, Code and Description
	''' back through the ByRef arguments. Two or more matches, no match, or an error return False
	''' and leave the arguments unchanged. This method uses chlHandler's database object, not a
	''' connection set.
	''' </summary>
	Public Overrides Function GetDetails(ByRef lID As Long, ByRef sCode As String,
		ByRef sDescription As String, sSearch1 As String,
		sSearch2 As String, eSearch As eSearchField,
		chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

		Dim sSQL As String
		Dim dstData As DataSet
		Dim iStatus As TrueFalseErrorType

		Try

			sSQL = ""
			' TOP 2 is enough to tell a unique match from an ambiguous one without reading every
			' duplicate.
			sSQL += " SELECT TOP 2"
			sSQL += "  [TMS_ManifestTemplate].[ID] "
			sSQL += ", [TMS_ManifestTemplate].Code "
			sSQL += ", [TMS_ManifestTemplate].Description "
			sSQL += " FROM [TMS_ManifestTemplate] "

			If eSearch = eSearchField.ID Then
				sSQL += " WHERE [TMS_ManifestTemplate].[ID] = " & lID
			Else
				sSQL += " WHERE "
				Select Case eSearch
					Case eSearchField.Code
						sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
				End Select
				' sSearch2 narrows a code search by depot. A value of 1 keeps templates whose from
				' and to depots are the same; any other number keeps those that differ. Text that
				' CDbl cannot convert throws, and the method returns False.
				If sSearch2 <> "" Then
					If CDbl(sSearch2) = 1 Then
						sSQL += " AND TMS_ManifestTemplate.FromDepotID = TMS_ManifestTemplate.ToDepotID "
					Else
						sSQL += " AND TMS_ManifestTemplate.FromDepotID <> TMS_ManifestTemplate.ToDepotID "
					End If
				End If
			End If

			dstData = chlHandler.DatabaseObject.GetDataSet(sSQL)

			iStatus = chlHandler.DatabaseObject.DatasetIsEmpty(dstData)

			Select Case iStatus
				Case TrueFalseErrorType.Error
					'Error has occured
					Call chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   chlHandler.DatabaseObject.GetErrorException,
													   MsgBoxStyle.Critical)
					Return (False)
				Case TrueFalseErrorType.True
					'No rows
					Return (False)
				Case Else
					'OK
			End Select

			If dstData.Tables(0).Rows.Count > 1 Then
				Return (False)
			End If

			' Code and Description are read as text, so nulls come back as empty strings.
			sCode = dstData.Tables(0).Rows(0)("Code").ToString
			sDescription = dstData.Tables(0).Rows(0)("Description").ToString
			lID = dstData.Tables(0).Rows(0)("ID")
			Return (True)

		Catch ex As Exception
			Call chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

		Return (False)

	End Function
	''' <summary>
	''' Returns the ID of one warehouse in the given depot, or 0 when the query fails, finds none,
	''' or raises an exception. TOP 1 with no ORDER BY means that when a depot has several
	''' warehouses, which one is returned is up to the database.
	''' </summary>
	Public Shared Function GetWarehouseIDByDepot(lDepotID As Long, typConnection As clsConnectionVars) As Long

		Dim sSQL As String
		Dim dstData As DataSet
		Dim lWarehouseID As Long
		Dim iStatus As TrueFalseErrorType

		Try
			sSQL = "SELECT TOP 1 ID FROM wms_warehouse WHERE depotid=  " & lDepotID
			dstData = typConnection.dbcConnector.GetDataSet(sSQL)

			iStatus = typConnection.dbcConnector.DatasetIsEmpty(dstData)

			' Both the error and the no-rows cases jump to the label below, which sets the result
			' to 0. An exception reaches the same label by falling out of the Try.
			Select Case iStatus
				Case TrueFalseErrorType.Error
					'Error has occured
					GoTo DefaultFailureExit
				Case TrueFalseErrorType.True
					'No rows
					GoTo DefaultFailureExit
				Case Else
					'OK
			End Select

			lWarehouseID = dstData.Tables(0).Rows(0)("ID")

			GetWarehouseIDByDepot = lWarehouseID

			Exit Function

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try

DefaultFailureExit:

		GetWarehouseIDByDepot = 0

	End Function
	''' <summary>
	''' Returns True when the warehouse belongs to lDepotID, by reading the warehouse's DepotID and
	''' comparing it. For example, warehouse 5 in depot 2 gives True for depot 2 and False for depot
	''' 3.
	''' </summary>
	Public Shared Function ValidateWarehouseByDepot(lDepotID As Long, lWarehouseID As Long, typConnection As clsConnectionVars) As Boolean

		Dim sSQL As String
		Dim dstData As DataSet
		Dim lDepot As Long
		Dim iStatus As TrueFalseErrorType

		Try
			sSQL = "SELECT DepotID FROM wms_warehouse WHERE ID =" & lWarehouseID
			dstData = typConnection.dbcConnector.GetDataSet(sSQL)

			iStatus = typConnection.dbcConnector.DatasetIsEmpty(dstData)

			' On a query error or no rows, lDepot stays 0. The comparison below is then True only
			' when lDepotID is also 0. An exception returns False.
			Select Case iStatus
				Case TrueFalseErrorType.Error
					'Error has occured
				Case TrueFalseErrorType.True
					'No rows
				Case Else
					'OK
					lDepot = dstData.Tables(0).Rows(0)("DepotID")
			End Select

			Return lDepotID = lDepot

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
													   ex,
													   MsgBoxStyle.Critical)
		End Try
		Return False

	End Function
End Class
