' Builds and applies cost updates for products that depend on changed records. GetAffectedProducts
' takes product, formula, procedure or work-centre IDs and fills two caller-owned DataViews, one
' of standard products and one of customer products. It walks formula links recursively through
' GetRelatedProducts, and PopulateRow does the duplicate check and the row copy. The shared
' GetProductsToUpdate checks default settings, then shows a prompt form and returns its result;
' UpdateProductCosts writes costs for the selected rows of such a result. The public Abort flag is
' checked inside the record loops and is set by the methods themselves when a query fails, and
' ProcessedRecord is raised as records are handled so a caller can show progress.
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports DBStructure.clsCommonFunctions
Imports Pricing

Public Class clsUpdateProductCosts

#Region " Properties/Observers "
	Public Event FoundNumRecords(sender As Object, e As System.EventArgs)
	''' <summary>
	''' Raised with empty EventArgs as each input record, or each work-centre product row, is
	''' handled. Handlers run synchronously on the thread doing the walk.
	''' </summary>
	Public Event ProcessedRecord(sender As Object, e As System.EventArgs)
	''' <summary>
	''' Event argument that carries a record count in its public NumRecords field, set once by the
	''' constructor.
	''' </summary>
	Public Class NumRecordsArgs
		Inherits System.EventArgs

		Public NumRecords As Integer

		Public Sub New(ByVal iNumRecords As Integer)
			NumRecords = iNumRecords
		End Sub

	End Class
	''' <summary>
	''' Public field that backs Abort. The walk methods read it in their loops and set it to True
	''' themselves when a query reports an error. Nothing here resets it, so it stays True after a
	''' failed run until a caller clears it.
	''' </summary>
	Public _bAbort As Boolean
	''' <summary>
	''' Lets a caller, for example a ProcessedRecord handler, stop the current walk at its next
	''' check.
	''' </summary>
	Public Property Abort() As Boolean
		Get
			Return (_bAbort)
		End Get
		Set(value As Boolean)
			_bAbort = value
		End Set
	End Property
#End Region

#Region " Functions "

	''' <summary>
	''' Function that returns a list of products that need to be updated with an effective date
	''' for each product.
	''' </summary>
	''' <param name="lstRecords">List of Records to begin processing (either FormulaID, ProductID or Workcentre ID)</param>
	''' <param name="eDocumentType">Type of Document to process (Formula, Product or Workcentre)</param>
	''' <param name="dtvStdProducts">DataView containing a list of products to process</param>
	''' <param name="dtvCustProducts">DataView containing a list of customer products to process</param>
	'''<param name="typConnection">A Connection Object</param>
	Public Sub GetAffectedProducts(ByVal lstRecords As List(Of Long), ByVal eDocumentType As eUpdateDocumentType, ByVal dtvStdProducts As DataView, ByVal dtvCustProducts As DataView, ByVal bIsMakeProduct As Boolean, ByVal typConnection As clsConnectionVars)

		Try

			' Dispatch by document type. Product and WorkCentre use only the first ID, so an empty
			' list throws there and ends in the Catch. ProductCost, Formula and Procedure loop
			' over every ID, and Procedure shares the Formula path.
			Select Case eDocumentType

				Case eUpdateDocumentType.ProductCost

					Call GetProductCostProducts(lstRecords, dtvStdProducts, dtvCustProducts, typConnection)

				Case eUpdateDocumentType.Product

					Call GetProductRelatedList(lstRecords(0), dtvStdProducts, dtvCustProducts, bIsMakeProduct, typConnection)

				Case eUpdateDocumentType.Formula

					Call GetFormulaProducts(lstRecords, dtvStdProducts, dtvCustProducts, typConnection)

				Case eUpdateDocumentType.WorkCentre

					Call GetWorkcentreProducts(lstRecords(0), dtvStdProducts, dtvCustProducts, typConnection)

				Case eUpdateDocumentType.Procedure

					Call GetFormulaProducts(lstRecords, dtvStdProducts, dtvCustProducts, typConnection)
			End Select

		Catch ex As Exception
			' Failures are reported through the handler rather than rethrown, so the caller is
			' left with whatever rows were added before the error.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Function that returns a list of products that need to be updated with an effective date
	''' for each Formula being processed
	''' </summary>
	''' <param name="lstProducts">List of Formulas</param>
	''' <param name="dtvStdProducts">DataView containing a list of products to process</param>
	''' <param name="dtvCustProducts">DataView containing a list of customer products to process</param>
	'''<param name="typConnection">A Connection Object</param>
	Private Sub GetProductCostProducts(ByVal lstProducts As List(Of Long),
									   ByVal dtvStdProducts As DataView,
									   ByVal dtvCustProducts As DataView,
									   ByVal typConnection As clsConnectionVars)

		Dim dtvMFProducts As DataView
		Dim dtsResults As DataSet

		Try

			' Clone copies the schema but no rows, so this scratch view starts empty. It takes
			' Tables(0), which matches dtvStdProducts only while that table is the first in
			' its DataSet. It is cleared for each record, so only that record's dependents
			' are paired with it.
			dtvMFProducts = New DataView(dtvStdProducts.Table.DataSet.Clone().Tables(0))

			dtsResults = New DataSet

			' Read once before the loop. Without this permission the source products are never
			' looked up or added to the customer view; only their dependents are gathered.
			Dim bCanViewCostProducts As Boolean = typConnection.chlHandler.SecurityObject.Permission("mnufmlcustcostupdate_entry")

			For iLoop As Integer = 0 To lstProducts.Count - 1

				If (_bAbort) Then Exit For

				If bCanViewCostProducts = True Then
					' Looked up only under the permission. Otherwise dtsResults stays the empty
					' DataSet made above, and each later read of its first row is guarded by the
					' same flag.
					dtsResults = GetProductDetails(lstProducts(iLoop), typConnection)

					' A query error stops the whole walk and sets Abort, so the caller can tell
					' that the lists are partial.
					If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = TrueFalseErrorType.Error Then
						_bAbort = True
						Exit For
					End If

					' A customer-owned source product goes to the customer view flagged as raw
					' material and not selected. UpdateProductCosts saves customer cost records
					' only for raw rows that end up selected.
					If dtsResults.Tables(0).Rows(0).Item("CustomerID") > 0 Then

						Call PopulateRow(dtsResults, 0, dtvCustProducts, typConnection, True, False)

					End If

				End If

				dtvMFProducts.Table.Clear()
				' Fills the scratch view with every product made, directly or through further
				' formula levels, from formulas that use this product as an ingredient.
				Call GetRelatedProducts(lstProducts(iLoop), dtvMFProducts, typConnection)

				For iSubLoop As Integer = 0 To dtvMFProducts.Count - 1

					' A customer-owned dependent is added to the customer view as selected and not
					' raw, so it joins the per-customer batch run in UpdateProductCosts.
					If dtvMFProducts(iSubLoop).Item("CustomerID") > 0 Then

						Call PopulateRow(dtvMFProducts.Table.DataSet, iSubLoop, dtvCustProducts, typConnection, False, True)

						If bCanViewCostProducts = True Then
							' When the source product is standard (CustomerID 0), a raw-material
							' copy is added to the customer view and relabelled with the
							' dependent's customer. Example: standard product 10 used by customer
							' 5's product 20 gives a row with ProductID 10, CustomerID 5, raw,
							' unselected. The edits go to the table's last row, which is where
							' PopulateRow appends.
							If dtsResults.Tables(0).Rows(0).Item("CustomerID") = 0 Then

								Call PopulateRow(dtsResults, 0, dtvCustProducts, typConnection, True, False)

								With dtvCustProducts.Table
									.Rows(.Rows.Count - 1).Item("CustomerID") = dtvMFProducts.Item(iSubLoop).Item("CustomerID")
									.Rows(.Rows.Count - 1).Item("CustomerCode") = dtvMFProducts.Item(iSubLoop).Item("CustomerCode")
									.Rows(.Rows.Count - 1).Item("CustomerDesc") = dtvMFProducts.Item(iSubLoop).Item("CustomerDesc")
								End With

							End If
						End If

					End If

					' Every dependent, customer-owned or not, is also listed in the standard view
					' as selected.
					Call PopulateRow(dtvMFProducts.Table.DataSet, iSubLoop, dtvStdProducts, typConnection, False, True)

				Next iSubLoop

				' Checked again because GetRelatedProducts may have set Abort during the inner
				' walk.
				If (_bAbort) Then Exit For

				' Progress tick for this source product. It is not raised for a record that
				' aborted.
				RaiseEvent ProcessedRecord(Me, New System.EventArgs)

			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Handles a single product. Its dependents go straight into the standard view as selected
	''' rows. When bIsMakeProduct is set, the product itself is added to the standard view as
	''' selected and, if customer-owned, to the customer view as neither raw nor selected. Unlike
	''' the list walkers it does not check Abort, and it raises ProcessedRecord once.
	''' </summary>
	Private Sub GetProductRelatedList(ByVal lProductID As Long,
									  ByVal dtvStdProducts As DataView,
									  ByVal dtvCustProducts As DataView,
									  ByVal bIsMakeProduct As Boolean,
									  ByVal typConnection As clsConnectionVars)

		Dim dtsItemDeails As DataSet

		Try

			' Writes directly into the caller's standard view with no scratch view, so PopulateRow
			' leaves that view's RowFilter at Selected = 1.
			Call GetRelatedProducts(lProductID, dtvStdProducts, typConnection)

			If bIsMakeProduct = True Then
				dtsItemDeails = GetProductDetails(lProductID, typConnection)

				Call PopulateRow(dtsItemDeails, 0, dtvStdProducts, typConnection, False, True)

				If dtsItemDeails.Tables(0).Rows(0).Item("CustomerID") > 0 Then
					Call PopulateRow(dtsItemDeails, 0, dtvCustProducts, typConnection, False, False)
				End If

			End If

			RaiseEvent ProcessedRecord(Me, New System.EventArgs)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Function that returns a list of products that need to be updated with an effective date
	''' for each Formula being processed
	''' </summary>
	''' <param name="lstProducts">List of Formulas</param>
	''' <param name="dtvStdProducts">DataView containing a list of products to process</param>
	''' <param name="dtvCustProducts">DataView containing a list of customer products to process</param>
	'''<param name="typConnection">A Connection Object</param>
	Private Sub GetFormulaProducts(ByVal lstProducts As List(Of Long),
								   ByVal dtvStdProducts As DataView,
								   ByVal dtvCustProducts As DataView,
								   ByVal typConnection As clsConnectionVars)

		' Each entry is used as a product ID, since GetProductDetails and GetRelatedProducts
		' both match it against products. The scratch view keeps rows across entries; those
		' rows are offered again, and PopulateRow drops them as duplicates.
		Dim dtvMFProducts As DataView
		Dim dtsItemDeails As DataSet

		Try

			dtvMFProducts = New DataView(dtvStdProducts.Table.DataSet.Clone().Tables(0))

			For iLoop As Integer = 0 To lstProducts.Count - 1

				If (_bAbort) Then Exit For

				' Each ID is looked up as a product; a query error aborts the whole run.
				dtsItemDeails = GetProductDetails(lstProducts(iLoop), typConnection)

				If typConnection.dbcConnector.DatasetIsEmpty(dtsItemDeails) = TrueFalseErrorType.Error Then
					_bAbort = True
					Exit For
				End If

				' Customer-owned entries go to the customer view as neither raw nor selected,
				' while the standard view always receives them as selected.
				If dtsItemDeails.Tables(0).Rows(0).Item("CustomerID") > 0 Then
					Call PopulateRow(dtsItemDeails, 0, dtvCustProducts, typConnection, False, False)
				End If

				Call PopulateRow(dtsItemDeails, 0, dtvStdProducts, typConnection, False, True)

				' Appends this entry's dependents, walked recursively, to the scratch view.
				Call GetRelatedProducts(lstProducts(iLoop), dtvMFProducts, typConnection)

				For iSubLoop As Integer = 0 To dtvMFProducts.Count - 1
					' Abort may be set by GetRelatedProducts or by an event handler, so the inner
					' loop stops too and the outer check below ends the run.
					If (_bAbort) Then Exit For

					If dtvMFProducts(iSubLoop).Item("CustomerID") > 0 Then

						' Customer-owned dependents are added unselected here, whereas
						' GetProductCostProducts adds them selected.
						Call PopulateRow(dtvMFProducts.Table.DataSet, iSubLoop, dtvCustProducts, typConnection, False, False)

					End If

					Call PopulateRow(dtvMFProducts.Table.DataSet, iSubLoop, dtvStdProducts, typConnection, False, True)

				Next


				If (_bAbort) Then Exit For

				RaiseEvent ProcessedRecord(Me, New System.EventArgs)

			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub
	''' <summary>
	''' Collects products made by active formulas whose active default work-centre link is
	''' lWorkCentreID, together with their dependents, into the standard view. A final pass then
	''' mirrors customer-owned rows into the customer view.
	''' </summary>
	Private Sub GetWorkcentreProducts(ByVal lWorkCentreID As Long,
									  ByVal dtvStdProducts As DataView,
									  ByVal dtvCustProducts As DataView,
									  ByVal typConnection As clsConnectionVars)

		Dim strSQL As String
		Dim dtsWorkcentres As DataSet
		Dim dtvWCProducts As DataView

		Try

			dtvWCProducts = New DataView(dtvStdProducts.Table.DataSet.Clone().Tables(0))

			strSQL = ""
			strSQL &= " SELECT FML_FormulaProduct.ProductID "
			strSQL &= ", Product.CustomerID "
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "CustomerCode")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "DebtorName", "Debtor", "Debtor_ML", "CustomerDesc")
			strSQL &= " FROM FML_FormulaProduct "
			strSQL &= " INNER JOIN Product ON Product.ID = FML_FormulaProduct.ProductID "
			' Translation and customer tables are left-joined on the current language, so products
			' without a translation row or without a customer still appear.
			strSQL &= " LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
			strSQL &= " LEFT JOIN Debtor ON Debtor.ID = Product.CustomerID "
			strSQL &= " LEFT JOIN Debtor_ML ON Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
			' A formula counts only if its link to this work centre is active and default and the
			' formula itself is active. The product must also be active.
			strSQL &= "  WHERE FML_FormulaProduct.FormulaID IN( " & vbNewLine
			strSQL &= "SELECT DISTINCT FormulaID FROM FML_FMWorkCentre "
			strSQL &= " INNER JOIN FML_Formula ON FML_Formula.ID = FML_FMWorkCentre.FormulaID "
			strSQL &= " WHERE WorkCentreID = " & CStr(lWorkCentreID)
			strSQL &= " AND FML_FMWorkCentre.Active = 1 AND FML_FMWorkCentre.IsDefault = 1"
			strSQL &= " AND FML_Formula.Active = 1) "
			strSQL &= " AND Product.Active = 1 "

			dtsWorkcentres = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsWorkcentres)

				' A query error is reported here and aborts. An empty result adds nothing new but
				' still runs the mirroring pass below.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					_bAbort = True
					Exit Sub

				Case TrueFalseErrorType.False
					For iWCLoop As Integer = 0 To dtsWorkcentres.Tables(0).Rows.Count - 1

						' The progress event fires once per product row from the query, before the
						' Abort check and before the row is added.
						RaiseEvent ProcessedRecord(Me, New System.EventArgs)

						If _bAbort Then Exit Sub


						' Each work-centre product is added before its dependents, which are
						' appended to the same standard view.
						Call PopulateRow(dtsWorkcentres, iWCLoop, dtvStdProducts, typConnection, False, True)

						With dtsWorkcentres.Tables(0).Rows(iWCLoop)
							Call GetRelatedProducts(.Item("ProductID"), dtvStdProducts, typConnection)
						End With

					Next

			End Select

			' Second pass over the standard view as PopulateRow left it, filtered to Selected = 1.
			' Customer-owned rows are copied to the customer view as neither selected nor raw.
			' Rows that were in the view before this call are included too.
			For iWCLoop As Integer = 0 To dtvStdProducts.Count - 1

				If (_bAbort) Then Exit For

				If dtvStdProducts(iWCLoop).Item("CustomerID") > 0 Then
					Call PopulateRow(dtvStdProducts.Table.DataSet, iWCLoop, dtvCustProducts, typConnection, False, False)
				End If

				If (_bAbort) Then Exit For

			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Depth-first walk. It finds every product made by an active formula that has lProductID on a
	''' line with TopLevel 0, adds each one to dtvProducts as selected and not raw, then recurses on
	''' it. Example: if 10 is an ingredient of a formula making 20, and 20 is an ingredient of a
	''' formula making 30, the view gets 20 and then 30. The recursion runs whether or not
	''' PopulateRow added the row, so shared dependents are visited again.
	''' </summary>
	Private Sub GetRelatedProducts(ByVal lProductID As Long,
								   ByVal dtvProducts As DataView,
								   ByVal typConnection As clsConnectionVars)

		Dim strSQL As String
		Dim dtsFormulaProducts As DataSet

		Try

			strSQL = ""
			' DISTINCT drops repeated rows when several matching formulas make the same product.
			strSQL &= " SELECT DISTINCT FML_FormulaProduct.ProductID "
			strSQL &= ", Product.CustomerID "
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "CustomerCode")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "DebtorName", "Debtor", "Debtor_ML", "CustomerDesc")
			strSQL &= " FROM FML_FormulaProduct "
			strSQL &= " INNER JOIN Product ON Product.ID = FML_FormulaProduct.ProductID "
			strSQL &= " LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
			strSQL &= " LEFT JOIN Debtor ON Debtor.ID = Product.CustomerID "
			strSQL &= " LEFT JOIN Debtor_ML ON Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
			strSQL &= " WHERE FML_FormulaProduct.FormulaID IN( " & vbNewLine
			strSQL &= "SELECT DISTINCT FML_FormulaLine.FormulaID FROM FML_FormulaLine " & vbNewLine
			strSQL &= " INNER JOIN FML_Formula ON FML_Formula.ID = FML_FormulaLine.FormulaID " & vbNewLine
			strSQL &= " WHERE FML_FormulaLine.ProductID = " & CStr(lProductID) & vbNewLine
			strSQL &= " AND FML_FormulaLine.TopLevel = " & CStr(0) & vbNewLine
			strSQL &= " AND FML_Formula.Active = " & CStr(1) & vbNewLine
			strSQL &= " ) " & vbNewLine

			dtsFormulaProducts = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormulaProducts)

				' On error the walk aborts, which also stops each enclosing recursion level at its
				' next Abort check.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					_bAbort = True
					Exit Sub

				Case TrueFalseErrorType.False
					For iWCLoop As Integer = 0 To dtsFormulaProducts.Tables(0).Rows.Count - 1

						If _bAbort Then Exit Sub

						Call PopulateRow(dtsFormulaProducts, iWCLoop, dtvProducts, typConnection, False, True)

						With dtsFormulaProducts.Tables(0).Rows(iWCLoop)
							Call GetRelatedProducts(.Item("ProductID"), dtvProducts, typConnection)
						End With

					Next

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Procdure to transfer the data from those products required to the provided dataview.
	''' </summary>
	''' <param name="dtsResults">Dataset containing the required products</param>
	''' <param name="iRow">Row from dataset to transfer to dataview</param>
	''' <param name="dtvProducts">Dataview to transfer information to</param>
	'''<param name="typConnection">A Connection Object</param>
	Private Sub PopulateRow(ByVal dtsResults As DataSet,
							ByVal iRow As Integer,
							ByVal dtvProducts As DataView,
							ByVal typConnection As clsConnectionVars,
							Optional ByVal bIsRawMaterial As Boolean = False,
							Optional ByVal bMakeSelected As Boolean = True)

		Dim iColLoop As Integer
		Dim drw As DataRow
		Try
			' Duplicate check across the target table. The filter replaces the caller's filter, so
			' unselected rows count too. Example: a source row with ProductID 42 and CustomerID 7
			' gives the filter ProductID = 42 AND CustomerID = 7, and any match means nothing is
			' added.
			dtvProducts.RowFilter = "ProductID = " & dtsResults.Tables(0).Rows(iRow).Item("ProductID") & " AND CustomerID = " & dtsResults.Tables(0).Rows(iRow).Item("CustomerID")

			If dtvProducts.Count > 0 Then

				' Both exits leave the view filtered to Selected = 1, and that is what callers see
				' when they loop over the view afterwards.
				dtvProducts.RowFilter = "Selected = 1"
				Exit Sub

			End If

			dtvProducts.RowFilter = "Selected = 1"

			drw = dtvProducts.Table.NewRow

			With dtsResults.Tables(0)

				' Columns are copied by name only when the target has them. Target columns without
				' a source match keep their defaults, and extra source columns are ignored.
				For iColLoop = 0 To dtsResults.Tables(0).Columns.Count - 1

					If dtvProducts.Table.Columns.Contains(dtsResults.Tables(0).Columns(iColLoop).ColumnName) Then

						drw.Item(dtsResults.Tables(0).Columns(iColLoop).ColumnName) = .Rows(iRow).Item(iColLoop)

					End If

				Next

			End With

			' The flags are written after the copy, so they override any Selected or RawMaterial
			' values coming from the source.
			drw.Item("Selected") = clsCommonFunctions.BooleanToYesNo(bMakeSelected, typConnection)

			drw.Item("RawMaterial") = clsCommonFunctions.BooleanToYesNo(bIsRawMaterial, typConnection)

			' The row is added to the table, not the view. An unselected row is stored but stays
			' hidden by the Selected = 1 filter until the filter changes.
			dtvProducts.Table.Rows.Add(drw)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Function to get the product details to be updated.
	''' </summary>
	''' <param name="lProductID">ProductID to retrive</param>
	'''<param name="typConnection">A Connection Object</param>
	Private Function GetProductDetails(ByVal lProductID As Long,
									   ByVal typConnection As clsConnectionVars) As DataSet

		Dim strSQL As String
		Dim dtsDetails As DataSet

		Try

			strSQL = ""
			' Product.ID is aliased to ProductID so that PopulateRow's filter and column copy find
			' the same names as in the formula queries.
			strSQL &= " SELECT Product.ID AS ProductID"
			strSQL &= ", Product.CustomerID "
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "CustomerCode")
			strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "DebtorName", "Debtor", "Debtor_ML", "CustomerDesc")
			strSQL &= " FROM Product " & vbNewLine
			strSQL &= " LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
			strSQL &= " LEFT JOIN Debtor ON Debtor.ID = Product.CustomerID "
			strSQL &= " LEFT JOIN Debtor_ML ON Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)

			strSQL &= " WHERE Product.ID = " & CStr(lProductID)

			dtsDetails = typConnection.dbcConnector.GetDataSet(strSQL)

			' An error is reported, but the DataSet is still returned, so callers make their own
			' DatasetIsEmpty check. An exception instead leaves the function returning Nothing.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDetails)

				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

			End Select

			Return (dtsDetails)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

#End Region

#Region " Shared Functions "

	''' <summary>
	''' Function to save the products to be updated.
	''' </summary>
	''' <param name="typUpdateProdCost">cls_UpdateProductCost object containing information to update the product costs</param>
	''' <param name="typConnection">A Connection Object</param>
	Public Shared Function UpdateProductCosts(ByVal typUpdateProdCost As cls_UpdateProductCost, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bResult As Boolean

		Try

			Dim iLoop As Integer
			Dim typCustProdCost As cls_CustomerProductCost
			Dim iOldCustomerID As Long
			Dim strSQL As String = ""
			Dim lstProducts As New List(Of Long)
			Dim dtvCustomerProducts As DataRowView
			Dim lstCustomerProducttoUpdate As New List(Of Long)
			' Passed unchanged to each cost-update call below.
			Dim bIsManufacturingInstalled As Boolean = clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.MFG, typConnection, False)

			' Nothing chosen for update counts as success.
			If typUpdateProdCost.UpdateStdProducts = False And typUpdateProdCost.UpdateCustProducts = False Then
				Return True
			End If

			If typUpdateProdCost.UpdateStdProducts = True Then

				' Uses the rows visible in the StdProducts view under its current filter.
				For iLoop = 0 To typUpdateProdCost.StdProducts.Count - 1

					lstProducts.Add(typUpdateProdCost.StdProducts.Item(iLoop).Item("ProductID"))

				Next

				' Standard run. The last two arguments, False and 0, are where the per-customer
				' calls below pass True and the customer ID.
				bResult = DBStructure.clsMFG_CostUpdate.UpdateProductCosts(lstProducts,
																		   typUpdateProdCost.CostDate,
																		   bIsManufacturingInstalled,
																		   typConnection,
																		   True,
																		   False,
																		   0)

				' Exit Try skips all customer work and returns the False result.
				If bResult = False Then Exit Try
			End If

			If typUpdateProdCost.UpdateCustProducts = True Then

				' First customer pass: selected raw-material rows, each saved on its own as a
				' customer cost record.
				typUpdateProdCost.CustProducts.RowFilter = "RawMaterial = " & CStr(1) & "AND Selected = " & CStr(1)

				For iLoop = 0 To typUpdateProdCost.CustProducts.Count - 1

					typCustProdCost = New cls_CustomerProductCost

					dtvCustomerProducts = typUpdateProdCost.CustProducts.Item(iLoop)

					typCustProdCost.ProductID = CType(dtvCustomerProducts.Item("ProductID"), Long)
					typCustProdCost.CustomerID = CType(dtvCustomerProducts.Item("CustomerID"), Long)
					typCustProdCost.EffectiveDate = typUpdateProdCost.CostDate
					' The cost price is read for each row from clsProductCost for the product at
					' CostDate. Each record's SQL goes through its own ExecTransaction call, and
					' the loop stops at the first failure.
					typCustProdCost.CostPrice = clsProductCost.GetProductCost(typUpdateProdCost.CostDate, typCustProdCost.ProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice
					typCustProdCost.UserID = typConnection.chlHandler.UserID

					strSQL = clsCustomerProductCost.GetSQL_SaveCustomerProductCost(typCustProdCost, typConnection.chlHandler, typConnection.prmParameters)
					bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
					If bResult = False Then Exit Try

				Next

				' Second pass: selected non-raw rows, sorted by customer so each customer's
				' products are contiguous and can be sent in one batch.
				typUpdateProdCost.CustProducts.RowFilter = "RawMaterial = " & CStr(0) & "AND Selected = " & CStr(1)
				typUpdateProdCost.CustProducts.Sort = "CustomerID"

				For iLoop = 0 To typUpdateProdCost.CustProducts.Count - 1
					dtvCustomerProducts = typUpdateProdCost.CustProducts.Item(iLoop)

					' Batch boundary. iOldCustomerID starts at 0, so the first row only records
					' its customer. Example: rows (5,P1), (5,P2), (9,P3) send [P1, P2] for
					' customer 5 when 9 appears, and [P3] for customer 9 after the loop.
					If dtvCustomerProducts.Item("CustomerID") <> iOldCustomerID Then
						If lstCustomerProducttoUpdate.Count > 0 Then
							bResult = DBStructure.clsMFG_CostUpdate.UpdateProductCosts(lstCustomerProducttoUpdate,
																					   typUpdateProdCost.CostDate,
																					   bIsManufacturingInstalled,
																					   typConnection,
																					   True,
																					   True,
																					   iOldCustomerID)
							If bResult = False Then Exit Try
							lstCustomerProducttoUpdate.Clear()
						End If
						iOldCustomerID = dtvCustomerProducts.Item("CustomerID")
					End If

					lstCustomerProducttoUpdate.Add(dtvCustomerProducts.Item("ProductID"))

				Next

				' Flushes the last customer's batch; its result becomes the function's return
				' value.
				If lstCustomerProducttoUpdate.Count > 0 Then
					bResult = DBStructure.clsMFG_CostUpdate.UpdateProductCosts(lstCustomerProducttoUpdate,
																			   typUpdateProdCost.CostDate,
																			   bIsManufacturingInstalled,
																			   typConnection,
																			   True,
																			   True,
																			   iOldCustomerID)
				End If


			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' Any exception counts as failure, whatever earlier steps already wrote.
			Return False
		End Try
		Return bResult

	End Function

	''' <summary>
	''' Function that returns a list of products that need to be updated with an effective date
	''' for the record provided.
	''' </summary>
	''' <param name="lRecordID">ID to begin processing (either FormulaID, ProductID or Workcentre ID)</param>
	''' <param name="eDocType">Type of Document to process (Formula, Product or Workcentre)</param>
	''' <param name="bIsMakeProduct">If this form being processed has the product as a make product.</param>
	''' <param name="dteDefaultDate">Default date to provide for updating product costs.</param>
	''' <param name="typConnection">A Connection Object</param>
	Public Shared Function GetProductsToUpdate(ByVal lRecordID As Long,
											   ByVal eDocType As eUpdateDocumentType,
											   ByVal bIsMakeProduct As Boolean,
											   ByVal dteDefaultDate As Date,
											   ByVal typConnection As clsConnectionVars) As cls_UpdateProductCost

		Try

			' Wraps the ID in a one-item list and defers to the list overload. An exception here
			' returns Nothing.
			Return (GetProductsToUpdate(New List(Of Long) From {lRecordID}, eDocType, bIsMakeProduct, dteDefaultDate, typConnection))

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Function that returns a list of products that need to be updated with an effective date
	''' for the records provided.
	''' </summary>
	''' <param name="lstRecords">List of Records to begin processing (either FormulaID, ProductID or Workcentre ID)</param>
	''' <param name="eDocType">Type of Document to process (Formula, Product or Workcentre)</param>
	''' <param name="bIsMakeProduct">If this form being processed has the product as a make product.</param>
	''' <param name="dteDefaultDate">Default date to provide for updating product costs.</param>
	''' <param name="typConnection">A Connection Object</param>
	Public Shared Function GetProductsToUpdate(ByVal lstRecords As List(Of Long),
											   ByVal eDocType As eUpdateDocumentType,
											   ByVal bIsMakeProduct As Boolean,
											   ByVal dteDefaultDate As Date,
											   ByVal typConnection As clsConnectionVars) As cls_UpdateProductCost

		' Returned unchanged, with CancelSave not set, whenever a setting check below skips the
		' prompt.
		Dim typUpdateProdCost As New cls_UpdateProductCost

		Try

			Dim defDefaulValue As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "PRODUCT_COST")
			' Skipped when the PRODUCT_COST default NEVER_AUTOMATE equals the parameter ID for
			' Yes.
			If Val(defDefaulValue.GetValue("NEVER_AUTOMATE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsParamVar.GetID(typConnection, "YESNO", YesNoType.Yes, ManageParameters.ReturnTypes.NumField1, False) Then
				Exit Try
			End If
			' Also skipped when the MFG module is not installed.
			If Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.MFG, typConnection, False) Then Exit Try

			defDefaulValue = New clsDefaultValueVar(typConnection, "MFG_COST_UPDATE")
			' The prompt is shown only when the MFG_COST_UPDATE default method equals the
			' RUN_COST_UPDATE parameter ID.
			If CLng(Val(defDefaulValue.GetValue("DEFAULT_METHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue))) <> clsParamVar.GetID(typConnection, "MFG_COST_UPDATE_GROUPS", clsMFG_Formula.MFG_COST_UPDATE_GROUPS_Enum.RUN_COST_UPDATE, ManageParameters.ReturnTypes.NumField1, False) Then
				Exit Try
			End If

			'Call the forms details to be checked.
			Dim frmCostUpd As frmCostUpdatePrompt

			' The form gets the connection, document type, records, date and make flag before it
			' is shown.
			frmCostUpd = CType(typConnection.chlHandler.ApplicationObject.GetForm("mnuCostUpdatePrompt"), frmCostUpdatePrompt)

			frmCostUpd.ConnectionObject = typConnection

			frmCostUpd.DocumentType = eDocType

			frmCostUpd.RecordsToProcess = lstRecords

			frmCostUpd.CostDate = dteDefaultDate

			frmCostUpd.IsMakeProduct = bIsMakeProduct

			' On OK the form's CostUpdateDetails replace the fresh object.
			If frmCostUpd.ShowDialog() = DialogResult.OK Then
				typUpdateProdCost = frmCostUpd.CostUpdateDetails
			Else
				' Any other dialog result marks the fresh object as cancelled.
				typUpdateProdCost.CancelSave = True
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typUpdateProdCost

	End Function

#End Region

End Class
