#Region "Option Statements"

Option Explicit On
Option Strict Off
Option Infer Off

#End Region

#Region "Imports"

Imports System.ComponentModel
Imports CentralHandlerLibrary
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraEditors
Imports ICSGrid
Imports ICS_Security
Imports CommonLibrary
Imports DBConnector
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Design
Imports System.Data
Imports System.Globalization
Imports icsSync
Imports SystemPublicInterface
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI

#End Region

Partial Public Class clsImport

	Implements IDisposable

#Region "API Variables"

#End Region

#Region "Budgets"

	Private Function ProcessBudgetImportData() As Boolean

		ProcessBudgetImportData = False


		Try

			Dim li_yearList As New List(Of Long)
			Dim lMonthCount As Integer = 0
			Dim iNeedToMatchCount As Integer = 0 'Counts the number of month columns - should all get matched.
			Dim sColCaption As String
			Dim dColDate As Date

			_lValidRows = 0
			_lProblemRows = 0

			'We presume that Year must be in the spreadsheet columns, we just need to know how many months we have
			'so we can work out how many matching columns we should expect to find, for the importable data we need...
			For lColumn As Integer = 0 To _dtImportedData.Columns.Count - 1
				' Prefixing "1 " turns a month caption into a full date. For example, "Jan-16"
				' becomes "1 Jan-16", which "d MMM-yy" parses as 1 January 2016. Captions that
				' don't parse are not month columns.
				sColCaption = "1 " & _dtImportedData.Columns(lColumn).Caption

				If ParseDate(sColCaption, dColDate, {"d MMM-yy", "d MMM yy"}) Then
					' Only captions that parse to a year after 1900 count. The same test is
					' repeated per row below and in PrepareBudgetImportColumns, so all three
					' must stay in step.
					If dColDate.Year > 1900 Then _
					iNeedToMatchCount += 1
				End If
			Next

			'We also need a Strucure-Sensitive DATAVIEW to work off, too.
			If _dtvGLLocation Is Nothing Then
				_dtvGLLocation = _typConnection.dbcConnector.GetDataView("SELECT ID,Description FROM FMS_GL_Location")
			End If

			If _dtvGLAccount Is Nothing Then
				_dtvGLAccount = _typConnection.dbcConnector.GetDataView("SELECT ID,GL_AccountNo FROM FMS_GL_Account")
			End If

			If _dtvGLPeriod Is Nothing Then
				_dtvGLPeriod = _typConnection.dbcConnector.GetDataView("SELECT ID,[YearID],[PeriodShortName] FROM [FMS_GL_Calendar]")
			End If
			ProgressReset(_dtImportedData.Rows.Count)

			Dim dr As DataRow

			'Loop through each row of data
			For Each dr In _dtImportedData.Rows
				Dim iColMatchCount As Integer = 0

				'Validate "main data" columns are valid - GL Account, Location
				dr(_sErrDescColumnName) = ""

				_dtvGLAccount.RowFilter = " GL_AccountNo = " & _typConnection.dbcConnector.Str2RowFilter(CStr(dr("GL Account")))

				' This is a fallback for accounts held with different text but the same
				' number, e.g. "01000" against "1000". If the cell doesn't parse as a number,
				' the failed text filter stays and the row is rejected below.
				If _dtvGLAccount.Count = 0 Then
					' maybe its a number?
					Dim dGLAccountAsNumber As Decimal
					If Decimal.TryParse(CStr(dr("GL Account")), dGLAccountAsNumber) Then
						' Invariant culture keeps the decimal point as "." in the filter,
						' whatever the machine's culture.
						_dtvGLAccount.RowFilter = " CONVERT(GL_AccountNo,'System.Decimal') = " & dGLAccountAsNumber.ToString(CultureInfo.InvariantCulture)
					End If
				End If

				' Exactly one match is required. Zero or several matches both count as not
				' matched.
				If _dtvGLAccount.Count = 1 Then
					dr("_GLAccountID_") = _dtvGLAccount(0)("ID")
					iColMatchCount += 1
				Else
					AppendErrorDescColumn(dr, "GL Account '" & dr("GL Account") & "' not matched")
				End If
				_dtvGLLocation.RowFilter = " Description = " & _typConnection.dbcConnector.Str2RowFilter(CStr(dr("Location")))
				If _dtvGLLocation.Count = 1 Then
					dr("_GLLocationID_") = _dtvGLLocation(0)("ID")
					iColMatchCount += 1
				Else
					AppendErrorDescColumn(dr, "Location '" & dr("Location") & "' not matched")
				End If

				lMonthCount = 0
				'Validate Year and months are all good.
				For lColumn As Integer = 0 To _dtImportedData.Columns.Count - 1
					sColCaption = "1 " & _dtImportedData.Columns(lColumn).Caption
					Dim period As String : period = ""
					If ParseDate(sColCaption, dColDate, {"d MMM-yy", "d MMM yy"}) Then
						If dColDate.Year > 1900 Then
							lMonthCount += 1
							' Rebuilding the name as "MMM yy" lets captions "Jan-16" and "Jan
							' 16" both look up period "Jan 16".
							period = Format(dColDate, "MMM yy")
							_dtvGLPeriod.RowFilter = " PeriodShortName = " & _typConnection.dbcConnector.Str2RowFilter(period)
							If _dtvGLPeriod.Count = 1 Then
								' The slot number is the month's position among month columns.
								' It is counted before the lookup, so an unmatched month still
								' uses up its slot. Only _GLPeriodID1_ to _GLPeriodID12_ are
								' created, so a thirteenth matched month column raises an
								' error here and the function returns False through the
								' handler.
								dr("_GLPeriodID" & (lMonthCount).ToString & "_") = _dtvGLPeriod(0)("ID")
								' This is overwritten by each matched month, so it holds the
								' last month's year. Mixed years are caught by li_yearList
								' instead.
								dr("_GLYearID_") = _dtvGLPeriod(0)("YearID")
								If li_yearList.Contains(CLng(_dtvGLPeriod(0)("YearID"))) = False Then li_yearList.Add(CLng(_dtvGLPeriod(0)("YearID")))
								iColMatchCount += 1
							Else
								AppendErrorDescColumn(dr, "GL Period '" & _dtImportedData.Columns(lColumn).Caption & "' not matched")
							End If
						End If
					End If
				Next
				' A row is valid only when the account, the location and every month column
				' all matched. With 12 month columns it needs 14 matches.
				If iColMatchCount = 2 + iNeedToMatchCount Then
					_lValidRows += 1
				Else
					_lProblemRows += 1
					If _lFirstRowIndexWithError = -1 Then _lFirstRowIndexWithError = _dtImportedData.Rows.IndexOf(dr)
				End If
				ProgressIncrement()
			Next
			' Exactly one distinct year across all rows is required. If no month matched
			' anywhere, the list is empty and the function falls through to False, as it also
			' does after an exception.
			If li_yearList.Count = 1 Then ' only one year in the list
				Return (_lProblemRows = 0 And _lValidRows > 0)
			Else
				If li_yearList.Count > 1 Then ' has more than one year specified in the spreadsheet
					_typConnection.chlHandler.MLMsg_Handler("clsImport_1", vbExclamation)
					Return False ' Display message and exit
				End If
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' Adds the working ID columns that ProcessBudgetImportData writes into, so this must run
	''' first. Returns True only when every step completes.
	''' </summary>
	Private Function PrepareBudgetImportColumns() As Boolean

		PrepareBudgetImportColumns = False

		Try

			'First do the "main columns": GL Location, GL Account and GL Year.
			_dtImportedData.Columns.Add(New DataColumn("_GLLocationID_", GetType(Long)))
			_dtImportedData.Columns.Add(New DataColumn("_GLAccountID_", GetType(Long)))
			_dtImportedData.Columns.Add(New DataColumn("_GLYearID_", GetType(Long)))

			Dim lMonthCount As Integer = 0
			Dim sColCaption As String
			Dim dColDate As Date

			With _dtImportedData

				'Then, add the month columns (Jan 16, Feb 16...) to the essential columns
				For lColumn As Integer = 0 To .Columns.Count - 1
					sColCaption = "1 " & .Columns(lColumn).Caption

					If ParseDate(sColCaption, dColDate, {"d MMM-yy", "d MMM yy"}) Then
						If dColDate.Year > 1900 Then
							_lstEssentialColumns.Add(.Columns(lColumn).Caption)
						End If
					End If

				Next

			End With

			_lstWorkingColumns.Add("_GLLocationID_")
			_lstWorkingColumns.Add("_GLAccountID_")
			_lstWorkingColumns.Add("_GLYearID_")

			' There are always twelve period slots, however many month columns the sheet has.
			For lMonthCount = 1 To 12

				Dim sThisColName As String = "_GLPeriodID" & lMonthCount.ToString & "_"

				_lstWorkingColumns.Add(sThisColName)
				_dtImportedData.Columns.Add(New DataColumn(sThisColName, GetType(Long)))
			Next

			_lstEssentialColumns.Add("Location")
			_lstEssentialColumns.Add("GL Account")


			'Phew!  We get to here, and we're done!  Let's get outa here!
			Return True

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

#End Region

#Region "Pricing"

	''' <summary>
	''' Returns the first column, in ascending MainPricingCodePriority, that exists in the sheet
	''' and is not blank. Priorities of zero or less are ignored. Returns "" when no column
	''' qualifies, or on error.
	''' </summary>
	Public Function GetMappedColumnThatLinksPricingCode(ByVal drRow As DataRow) As String
		GetMappedColumnThatLinksPricingCode = ""

		Try

			Dim lst As List(Of TemplateMap) = (From x As TemplateMap In _TemplateMaps Where x.Pricing IsNot Nothing AndAlso x.Pricing.MainPricingCodePriority > 0 Order By x.Pricing.MainPricingCodePriority).ToList

			'THIS SEQUENCE (THE TEMPLATE MAPPED ORDER) will contain some items that are
			'not only not to do with pricing codes but also are NOT PART of the incoming spreadsheet columns at all.
			For Each oTemplateMap As TemplateMap In lst
				'So, here we go checking each field mapped that is live & was used for the
				'Main Pricing Code and is actually in the spreadsheet.

				If drRow.Table.Columns.Contains(oTemplateMap.InColumnName) AndAlso drRow.Item(oTemplateMap.InColumnName).ToString.Trim <> "" Then

					Return oTemplateMap.InColumnName
				End If

			Next
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' A column is required when its table type is one of the pricing code's tables. If the
	''' code has a rate table, base and blanket columns are required as well, and
	''' eIndirectlyRequiredTableType is set to rate.
	''' </summary>
	Private Function IsRequiredByPricingCode(ByRef typValidationVars As ValidationVars, typFieldTemplate As TemplateMap) As Boolean
		IsRequiredByPricingCode = False

		Try
			' Cleared first so that every early exit leaves the column marked as unused.
			typValidationVars.bColumnUsedInPricingCode = False


			If typFieldTemplate Is Nothing Then Exit Function

			If typFieldTemplate.Pricing Is Nothing Then Exit Function

			If typFieldTemplate.Pricing.PricingTableType = Pricing.enumPricingTableType.fixed_nothing Then Exit Function

			If typValidationVars.typPCVar Is Nothing Then Exit Function

			' Reset only after the early exits; on those exits it keeps the value left from
			' the previous column.
			typValidationVars.eIndirectlyRequiredTableType = Pricing.enumPricingTableType.fixed_nothing

			' TABLE BLANKET & BASE
			'   adds dependency to ...
			' TABLE RATE
			Dim lstTableTypes As List(Of Pricing.enumPricingTableType)
			lstTableTypes = (From x As Pricing.clsNewPricingCodeVariables.clsPricingTable In typValidationVars.typPCVar.lstCodeTables _
											Select x.TableTypeEnum).Cast(Of Pricing.enumPricingTableType).ToList

			IsRequiredByPricingCode = lstTableTypes.Contains(typFieldTemplate.Pricing.PricingTableType)

			If IsRequiredByPricingCode = False Then
				If lstTableTypes.Contains(Pricing.enumPricingTableType.rate) Then
					Select Case typFieldTemplate.Pricing.PricingTableType
						Case Pricing.enumPricingTableType.base, _
									Pricing.enumPricingTableType.blanket
							IsRequiredByPricingCode = True
							typValidationVars.eIndirectlyRequiredTableType = Pricing.enumPricingTableType.rate

					End Select
				End If
			End If

			typValidationVars.bColumnUsedInPricingCode = IsRequiredByPricingCode
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Counts configured mappings whether or not their columns are in the sheet. Returns 0 on
	''' error.
	''' </summary>
	Private Function GetNumberColumnsUsedForMainPricingCode() As Integer
		GetNumberColumnsUsedForMainPricingCode = 0
		Try

			GetNumberColumnsUsedForMainPricingCode = (From x As TemplateMap In _TemplateMaps Where x.Pricing IsNot Nothing AndAlso x.Pricing.MainPricingCodePriority > 0).ToList.Count()


		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Only Pricing imports are checked. Having code columns configured but none matched is an
	''' error. Having none configured is an error only when the template has no overall pricing
	''' code either.
	''' </summary>
	Private Function ProcessPricingCodeMatches(drRow As DataRow, bMatchedAnyColumnUsedForMainPricingCode As Boolean)
		Try

			Select Case _eThisImportDestination
				Case enumImportGenDestinationType.Pricing

					Dim iNumColumnsUsedInMainPricingCode As Integer = GetNumberColumnsUsedForMainPricingCode()
					If bMatchedAnyColumnUsedForMainPricingCode = False And iNumColumnsUsedInMainPricingCode > 0 Then

						AppendErrorDescColumn(drRow, "Main Pricing Code unable to be derived from " & GetMainPricingCodeNotMatchMessage(drRow) & ", or not matched")

					ElseIf iNumColumnsUsedInMainPricingCode = 0 And _typTemplateName._OverallPricingCodeID = 0 Then

						' because getting messy and confusing with stuff being added to a code in the ImportTemplate GUI with the wrong order,
						'  it is a valid setup to import with no Pricing Code e.g. for setting up a lookup table.
						'  so the warning is changed to allow imports for tables like Lookups to import -
						'  it should maybe be impossible to save the template if we specify the Pricing Code Order but have no default pricing code, thou.
						AppendErrorDescColumn(drRow, "No Pricing code allocated.")

					End If
			End Select

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Only ever sets the flag to True, so the caller must clear it for each row.
	''' </summary>
	Private Function WasMainPricingCodeMatched(typFieldTemplateMap As TemplateMap, ByRef bMatchedAnyColumnUsedForMainPricingCode As Boolean)
		Try

			Select Case _eThisImportDestination
				Case enumImportGenDestinationType.Pricing
					If typFieldTemplateMap IsNot Nothing AndAlso typFieldTemplateMap.Pricing IsNot Nothing AndAlso typFieldTemplateMap.Pricing.MainPricingCodePriority > 0 Then
						bMatchedAnyColumnUsedForMainPricingCode = True
					End If
			End Select


		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	Private Function ProcessSpecialCasesForPricing(ByVal drRow As DataRow, ByVal typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
		Try
			Dim iRunRateRootID As Long = 0

			Dim typFieldTemplate As TemplateMap = typFieldMap

			'this is temporary here - needed in fact to appropriately set the bColumnUsedInPricingCode for a RATECARD RUNRATE NAME
			'   because we really look for values in the RATECARD RUNRATE NUMBER column.
			IsRequiredByPricingCode(typValidationVars, typFieldTemplate)

			If typFieldTemplate Is Nothing OrElse typFieldTemplate.ColumnType Is Nothing Then Exit Function

			Select Case typFieldTemplate.ColumnType.Type
				Case enumImportTemplateColumnType.Ratecard_RunRate

					If drRow.Item(typFieldTemplate.InColumnName).ToString.Trim <> "" Then

						Dim dRunRateFrom As Decimal = Val(GetValueFromColumnType(drRow, enumImportTemplateColumnType.QtyBreakNumericFrom))
						Dim dRunRateTo As Decimal = Val(GetValueFromColumnType(drRow, enumImportTemplateColumnType.QtyBreakNumericTo))

						' The lookup runs only when From or To is non-zero. Otherwise the
						' value passes with no check and no error.
						If typFieldTemplate.ColumnType.LookupData IsNot Nothing And (dRunRateFrom <> 0 Or dRunRateTo <> 0) Then
							If dRunRateTo >= 99999 Then dRunRateTo = -1
							' E.g. From 100, To 99999 gives "Numfield1 = 100 AND Numfield2 =
							' -1 AND Numfield10 = " followed by the matched debtor value.
							Dim sFilter As String = " Numfield1 = " & dRunRateFrom & " AND Numfield2 = " & dRunRateTo
							sFilter &= " AND Numfield10 = " & GetMatchedValueFromColumnType(drRow, enumImportTemplateColumnType.DebtorCode, True).ToString
							' Unchanged state means rows added or edited in LookupData since
							' its last AcceptChanges are not searched.
							Dim dvTemp As New DataView(typFieldTemplate.ColumnType.LookupData, sFilter, "", DataViewRowState.Unchanged)
							If dvTemp.Count = 1 Then
								iRunRateRootID = CLng(dvTemp.Item(0).Item("ID"))
								UpdateWorkingFieldValue(typFieldTemplate, drRow, iRunRateRootID)
								typValidationVars.bThisValueMatched = True
							End If
							If typValidationVars.bThisValueMatched = False Then
								AppendErrorDescColumn(drRow, typFieldTemplate.Description & " '" & drRow.Item(typFieldTemplate.InColumnName) & "' not matched")
							End If
						End If

					Else
						' With no run-rate name on this row, the value is copied from the
						' first imported row whose working value equals this row's ratecard
						' number. This happens only when some incoming field is mapped as
						' Ratecard_Number.
						Dim dRunRateRootID As String = GetValueFromColumnType(drRow, enumImportTemplateColumnType.Ratecard_Number)

						If dRunRateRootID <> "" Then

							If (From x As IncomingField In _lstInFields.AsEnumerable _
								Where x.MapMatrix IsNot Nothing _
								Where x.MapMatrix.ColumnType IsNot Nothing _
								Where x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.Ratecard_Number).FirstOrDefault IsNot Nothing Then

								Dim drWithDefinitionNames As DataRow = (From x In _dtImportedData _
									Where x.Field(Of String)(typFieldMap.ColumnType.WorkingFieldName) = dRunRateRootID).FirstOrDefault

								If drWithDefinitionNames IsNot Nothing Then

									Dim sAssignToColName As String = typFieldMap.InColumnName
									If typFieldMap.ColumnType.WorkingFieldName <> "" Then sAssignToColName = typFieldMap.ColumnType.WorkingFieldName

									drRow.Item(sAssignToColName) = drWithDefinitionNames.Item(sAssignToColName)
									typValidationVars.bThisValueMatched = True
								End If

							End If

						End If
					End If

			End Select

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Builds text such as "[Code] - 'A1', or [Region] - ''". Every main-pricing-code field is
	''' listed in priority order, blank values included.
	''' </summary>
	Private Function GetMainPricingCodeNotMatchMessage(drRow As DataRow) As String
		GetMainPricingCodeNotMatchMessage = String.Empty

		Try

			Dim lst As List(Of IncomingField) = (From x As IncomingField In _lstInFields Where x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.Pricing IsNot Nothing AndAlso x.MapMatrix.Pricing.MainPricingCodePriority > 0 Order By x.MapMatrix.Pricing.MainPricingCodePriority).ToList

			'Each incoming field that was used for the Main Pricing Code is listed with its value.
			For Each inf As IncomingField In lst

				If GetMainPricingCodeNotMatchMessage <> "" Then
					GetMainPricingCodeNotMatchMessage &= ", or "
				End If
				GetMainPricingCodeNotMatchMessage &= "[" & inf.InColumnName & "] - '" & drRow.Item(inf.InColumnName).ToString & "'"

			Next
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	Private Sub PushDataIntoPCodeandPParcel(drRowOfImportData As DataRow,
																					ByRef typPCVar As Pricing.clsNewPricingCodeVariables,
																					ByRef lstPricingParcels As List(Of clsPriceParcel),
																					sErrorPrefix As String)

		Try
			Dim typSinglePricingParcel As New clsPriceParcel

			If typPCVar Is Nothing Then Exit Sub

			PopulateRowToPricingParcel(drRowOfImportData, typSinglePricingParcel, typPCVar)


			'                       Push in to objects from import field, & start pushing data into the pricing code 
			'                       We can then instantiate parcels with a pricing codevariables.
			If Not typSinglePricingParcel Is Nothing Then
				' A clone is added to the list, not the working parcel.
				Dim typNewParcel As clsPriceParcel = CType(typSinglePricingParcel.Clone, clsPriceParcel)
				lstPricingParcels.Add(typNewParcel)
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Sub

#End Region

End Class
