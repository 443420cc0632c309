' Builds SQL text for the ProdAltProd table, which links a product to its alternative products,
' and maps the query results into cls_ProdAltProd objects. Reads go through GetProdAltProd, which
' wraps a ProductID filter around the joined SELECT from GetSQL_ProdAltProd. If the read fails it
' falls back to an empty dataset with the same columns, and Populate_ProdAltProd then turns the
' rows into objects. The GetSQL_ builders only return text. InsertProdAltProd runs its insert, and
' GetSubstituteProductSOH queries warehouse stock to choose one alternative product that can cover
' a quantity.
Imports DBConnector
Imports CommonLibrary
Imports Mod_GlobalVariables

Public Class clsProdAltProd


	Private Const _iAltProd_Code_ColumnIndex As Integer = 0
	Private Const _iAltProd_Desc_ColumnIndex As Integer = 1
	Private Const _iAltProd_Rank_ColumnIndex As Integer = 2
	Private Const _iAltProd_IsAutoSubstitute_ColumnIndex As Integer = 3
	Private Const _iAltProd_ID_ColumnIndex As Integer = 4

#Region "ProdAltProd Functions"

#Region "Insert"

	''' <summary>
	''' A non-empty sAutoProductID is spliced into the VALUES list as raw text in place of
	''' .ProductID. An empty string falls back to the object's own ProductID. Rank goes through
	''' Str2SQL, while the numeric columns are concatenated as they are.
	''' </summary>
	Public Shared Function GetSQL_Insert_ProdAltProd(ByVal typProdAltProd As cls_ProdAltProd, ByVal sAutoProductID As String, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typProdAltProd

				sSQL = " INSERT INTO [ProdAltProd] "
				sSQL &= " ( "
				sSQL &= "  [ProductID] "
				sSQL &= ", [AltProdID] "
				sSQL &= ", [Rank] "
				sSQL &= ", [IsAutoSubstitute] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				If sAutoProductID = "" Then
					sSQL &= "  " & .ProductID
				Else
					sSQL &= "  " & sAutoProductID
				End If
				sSQL &= ", " & .AltProdID
                   sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Rank)
                   sSQL &= ", " & .IsAutoSubstitute
				sSQL &= " ) "

			End With


		Catch ex As Exception
			' On any exception the returned text becomes an EXEC of LogCriticalError naming this
			' method, so a caller that executes the result runs that call instead of an insert.
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Passes an empty sAutoProductID, so the row always uses typProdAltProd.ProductID. Returns
	''' True only when ExecSQL reports success. On failure it passes the connector's last exception
	''' to Err_Handler and returns False.
	''' </summary>
	Public Shared Function InsertProdAltProd(ByVal typProdAltProd As cls_ProdAltProd, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bReturnVal As Boolean = False

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_ProdAltProd(typProdAltProd, "", typConnection)

			If typConnection.dbcConnector.ExecSQL(sSQL) Then

				bReturnVal = True

			Else
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bReturnVal
	End Function

#End Region

#Region "Update"

	''' <summary>
	''' Matches the row by ID and rewrites all four data columns, ProductID included.
	''' IsAutoSubstitute is written through CInt, so the flag is stored as its numeric value.
	''' </summary>
	Public Shared Function GetSQL_Update_ProdAltProd(ByVal typProdAltProd As cls_ProdAltProd, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typProdAltProd

				sSQL = " UPDATE [ProdAltProd] "

                   sSQL &= " SET "
                   sSQL &= " [ProductID] = " & .ProductID & ", "
                   sSQL &= " [AltProdID] = " & .AltProdID & ", "
                   sSQL &= " [Rank] = " & typConnection.dbcConnector.Str2SQL(.Rank) & ", "
                   sSQL &= " [IsAutoSubstitute] = " & CInt(.IsAutoSubstitute)

				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID

			End With


		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

#End Region

	''' <summary>
	''' Removes every alternative linked to lProductID in one statement rather than a single link by
	''' ID. A product with no links deletes nothing.
	''' </summary>
	Public Shared Function GetSQL_Delete_ProdAltProd(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [ProdAltProd] "

			sSQL &= " WHERE "
			sSQL &= " [ProductID] = " & lProductID


		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function
	''' <summary>
	''' The inner join drops any link whose AltProdID has no Product row. The left join to
	''' Product_ML for the current language keeps products that have no translation. The whole query
	''' is wrapped as a derived table named ProdAltProd, so sCondition is appended raw after it and
	''' can refer to output columns such as ProductID or AltProdCode without aliases.
	''' </summary>
	Public Shared Function GetSQL_ProdAltProd(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try
			sSQL = " SELECT " & vbCrLf
			sSQL &= " * " & vbCrLf
			sSQL &= " FROM " & vbCrLf
			sSQL &= " ( " & vbCrLf
			sSQL &= " SELECT " & vbCrLf
			sSQL &= "  PAP.[ID] " & vbCrLf
			sSQL &= ", PAP.[ProductID] " & vbCrLf
			sSQL &= ", PAP.[AltProdID] " & vbCrLf
			' A comma is written only before the first generated field, and none is written
			' between the two generated fields or before PAP.[Rank]. The text from
			' GenerateMLFieldStatement therefore has to carry its own trailing separator for the
			' column list to parse.
			sSQL &= "," & typConnection.chlHandler.GenerateMLFieldStatement("Code", "P", "P_ML", "AltProdCode")
			sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("LongDescription", "P", "P_ML", "AltProdDesc")
			sSQL &= " PAP.[Rank] " & vbCrLf
			sSQL &= ", PAP.[IsAutoSubstitute] " & vbCrLf
			sSQL &= " FROM " & vbCrLf
			sSQL &= "   [ProdAltProd] AS [PAP] " & vbCrLf
			sSQL &= "   INNER JOIN " & vbCrLf
			sSQL &= "   ( " & vbCrLf
			sSQL &= "       [Product] AS [P] " & vbCrLf
			sSQL &= "       LEFT JOIN " & vbCrLf
			sSQL &= "       [Product_ML] AS [P_ML] " & vbCrLf
			sSQL &= "       ON (P.ID = P_ML.ProductID AND P_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbCrLf
			sSQL &= "   ) " & vbCrLf
			sSQL &= " ON PAP.AltProdID = P.ID "
			sSQL &= " ) AS [ProdAltProd] " & vbCrLf
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Fills one object from row lRow of the first table. Rank is read through ToString, so a null
	''' Rank becomes an empty string. IsAutoSubstitute is converted from its text form into
	''' YesNoType. If lRow is out of range, the exception is reported and the object comes back as
	''' far as it was filled.
	''' </summary>
	Public Shared Function Populate_ProdAltProd(ByVal lRow As Long, ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As cls_ProdAltProd

		Dim typProdAltProd As New cls_ProdAltProd

		Try
			' check for empty dataset
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				' Only the Error result is reported. An empty dataset (True) matches no Case, so
				' the caller gets a default, unfilled cls_ProdAltProd.
				Case DBConnector.TrueFalseErrorType.Error

					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				Case DBConnector.TrueFalseErrorType.False

					' populate the variables with values from the given
					' row of the dataset
					With dtsDataset.Tables(0).Rows(lRow)

						typProdAltProd.ID = .Item("ID")
						typProdAltProd.ProductID = .Item("ProductID")
						typProdAltProd.AltProdID = .Item("AltProdID")
						typProdAltProd.Rank = .Item("Rank").ToString
						typProdAltProd.IsAutoSubstitute = CType(.Item("IsAutoSubstitute").ToString, DBConnector.YesNoType)

					End With

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typProdAltProd

	End Function

	''' <summary>
	''' Builds one object per row by calling the single-row overload for each index.
	''' </summary>
	Public Shared Function Populate_ProdAltProd(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lProductID As Long = 0) As cls_ProdAltProd()

		Dim typProdAltProd() As cls_ProdAltProd = Nothing

		Try
			' Starting with a zero-length array means the caller gets an empty array, not Nothing,
			' when there are no rows or the dataset check fails.
			ReDim typProdAltProd(-1)

			' check for empty dataset
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case DBConnector.TrueFalseErrorType.False

					For lLoop As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1

						ReDim Preserve typProdAltProd(lLoop)

						typProdAltProd(lLoop) = Populate_ProdAltProd(lLoop, dtsDataset, typConnection)

						' A positive lProductID overrides the ProductID on every element. For
						' example, rows read for product 5 with lProductID 9 come back with
						' ProductID 9 but keep their original ID and AltProdID.
						If lProductID > 0 Then
							typProdAltProd(lLoop).ProductID = lProductID
						End If

					Next

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typProdAltProd

	End Function

	''' <summary>
	''' The WHERE clause applies to the outer derived table, so [ProductID] refers to the link's
	''' owning product rather than to the alternative product.
	''' </summary>
	Public Shared Function GetProdAltProd(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As DataSet

		Dim dtsDataset As New DataSet


		Try
			Dim sSQL As String = ""
			Dim sCondition As String = ""

			sCondition = " WHERE "
			sCondition &= " [ProductID] = " & lProductID

			sSQL = GetSQL_ProdAltProd(typConnection, sCondition)

			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' On a failed read the result is replaced by an empty table with the same column
				' names, so code that reads columns by name still finds them.
				dtsDataset = InitialiseDataset(typConnection)
			End If

			gcmlFunction.SetDefault(dtsDataset, "")

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return dtsDataset

	End Function

	''' <summary>
	''' Returns the AltProdID of the best alternative for lForProductID in lWarehouseID whose free
	''' stock (SOHQty minus CommittedQty) is at least decQty. Returns 0 when nothing qualifies or
	''' when an error occurs. When bAutoSubstituteOnly is set, only links with IsAutoSubstitute = 1
	''' are considered.
	''' </summary>
	Public Shared Function GetSubstituteProductSOH(typConnection As clsConnectionVars, ByVal lForProductID As Long, ByVal lWarehouseID As Long, ByVal decQty As Decimal, ByVal bAutoSubstituteOnly As Boolean) As Long
		Dim iBestAltProdID As Long = 0
		Dim dtsDataset As New DataSet

		Try
			Dim sSQL As String = ""
			sSQL = " SELECT "
			sSQL &= " ALT.AltProdID FROM ProdAltProd ALT"
			sSQL &= " JOIN WMS_ProdWH PWH on  PWH.ProductID = ALT.AltProdID  "
			sSQL &= " WHERE ALT.ProductID = " & lForProductID
			If bAutoSubstituteOnly Then
				sSQL &= " AND ALT.IsAutoSubstitute = 1"
			End If
			sSQL &= " AND PWH.WarehouseID = " & lWarehouseID
			' InvariantCulture writes decQty with a '.' decimal point whatever the current
			' culture, so 2.5 is never written as 2,5 inside the SQL. A candidate with 3 free when
			' 5 is needed is excluded here.
			sSQL &= " AND (PWH.SOHQty - PWH.CommittedQty) >= " & decQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
			' The lowest Rank wins. Rank is held as text, so it is ordered by its length first,
			' which puts rank 2 before rank 10. Among equal ranks, the smallest free quantity that
			' still covers decQty comes first. For example, needing 10 with free stock of 12 and 50
			' at the same rank picks the 12, leaving the larger stock untouched.
			sSQL &= " Order by LEN(ALT.Rank), ALT.Rank, (PWH.SOHQty - PWH.CommittedQty) "
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return 0
			End If

			' No qualifying row gives the same 0 as the error paths, so callers cannot tell "no
			' substitute" apart from a failure.
			If dtsDataset.Tables(0).Rows.Count = 0 Then Return 0

			iBestAltProdID = (dtsDataset.Tables(0).Rows(0)("AltProdID"))

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return iBestAltProdID
	End Function

	''' <summary>
	''' Gives an empty table whose column names and types match the SELECT output: Rank as String
	''' and IsAutoSubstitute as Integer.
	''' </summary>
	Private Shared Function InitialiseDataset(ByVal typConnection As clsConnectionVars) As DataSet

		Dim dtsDataset As New DataSet

		Try
			' add the first table
			dtsDataset.Tables.Add(New DataTable("Table"))

			' add columns
			With dtsDataset.Tables(0).Columns
				.Add(New DataColumn("ID", GetType(Long)))
				.Add(New DataColumn("ProductID", GetType(Long)))
				.Add(New DataColumn("AltProdID", GetType(Long)))
				.Add(New DataColumn("AltProdCode", GetType(String)))
				.Add(New DataColumn("AltProdDesc", GetType(String)))
				.Add(New DataColumn("Rank", GetType(String)))
				.Add(New DataColumn("IsAutoSubstitute", GetType(Integer)))
               End With


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return dtsDataset

	End Function

#End Region

End Class
