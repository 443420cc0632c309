Imports ICS_Enums
''' <summary>
''' Shared helpers that convert quantities through each unit's ConversionQty, the multiplier that
''' turns a quantity in that unit into stock on hand units.
''' </summary>
Public Class clsUnitOfMeasure

    ''' <summary>
    ''' Cached for the life of the process; zero means the kilogram unit has not been found yet.
    ''' </summary>
    Private Shared _lKGTypeID As Long
    Private Shared _lKGUOMID As Long

    ''' <summary>
    ''' Get Unit Of Measure quantity for new quantity.
    ''' This will convert the point of sale quantity into the stock on hand quantity
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="lUomID">Point of Sale unit of measure</param>
    ''' <param name="decQty">Quanity in point of sale unit of measure</param>
    ''' <returns>Quantity in stock on hand unit of measure</returns>
    Public Shared Function GetStockOnHandUOMQty(ByVal lUomID As Long, ByVal decQty As Decimal, typConnection As clsConnectionVars) As Decimal

        ' Zero is returned for a zero quantity, a zero unit ID, an unknown unit or a caught error,
        ' so callers cannot tell these apart by the value.
        GetStockOnHandUOMQty = 0

        Try
			
			Dim typProdAltUom As New cls_ProdAltUOM

			' A zero quantity or unit returns zero with no lookup and no message.
			If decQty = 0 Or lUomID = 0 Then Exit Function
			' This overload looks the unit up by its ID alone, without a product.
			typProdAltUom = clsProdAltUOM.GetProdAltUOM(lUomID, typConnection)
			' An ID below 1 means no matching unit row; the user gets the message and the result
			' stays zero.
			If typProdAltUom.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", vbExclamation)
                Exit Function
            End If

            'This return the quantity in the stock on hand UOM
            GetStockOnHandUOMQty = decQty * typProdAltUom.ConversionQty

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Get the quantity in the Stock on hand UOM
    ''' </summary>
    ''' <param name="lProductID">ID of the product you want the quantity in the stock on hand uom for</param>
    ''' <param name="lParamUomID">ID to the Parameter that stores the UOM that is currently used, you want to convert to the Stock on hand UOM</param>
    ''' <param name="decQty">Quanntiy of Current UOM</param>
    ''' <param name="typConnection"></param>
    ''' <returns>The quantity of the product as per the stock on hand uom</returns>
    Public Shared Function GetStockOnHandUOMQty(ByVal lProductID As Long, ByVal lParamUomID As Long, ByVal decQty As Decimal, typConnection As clsConnectionVars) As Decimal

        ' Zero for a zero quantity, a zero unit, an unknown unit or an error.
        GetStockOnHandUOMQty = 0

        Try
            Dim typProdAltUOM As New cls_ProdAltUOM
            Dim lProdAltUOMID As Long = -1

            If decQty = 0 Or lParamUomID = 0 Then Exit Function
            ' Looked up with the product as well as the parameter unit, so the multiplier comes
            ' from that product's row.
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lProdAltUOMID, lProductID, lParamUomID)
            If typProdAltUOM.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", vbExclamation)
                Exit Function
            End If

            ' Example: 2 of a unit with ConversionQty 6 give 12 stock on hand units.
            GetStockOnHandUOMQty = decQty * typProdAltUOM.ConversionQty
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Gets the quantity, in the new UOM, from the type UOM.
    ''' </summary>
    ''' <param name="lUomID_From">Unit Of Measure converted from.</param>
    ''' <param name="lUomID_To">Unit of Measure converted to.</param>
    ''' <param name="decQty_From">Quanity in the From Unit of Measure.</param>
    ''' <param name="typConnection"></param>
    ''' <returns>Quanitity in the To Unit Of Measure.</returns>
    Public Overloads Shared Function GetUnitOfMeasureQty(ByVal lUomID_From As Long, ByVal lUomID_To As Long, ByVal decQty_From As Decimal, typConnection As clsConnectionVars) As Decimal

        ' Zero for a zero quantity, a missing unit, a zero target multiplier or an error.
        GetUnitOfMeasureQty = 0

        Try
            Dim typUOMFrom, typUOMTo As cls_ProdAltUOM

            ' Only the quantity is checked here; zero unit IDs go on to the lookup.
            If decQty_From = 0 Then Exit Function
            typUOMFrom = clsProdAltUOM.GetProdAltUOM(lUomID_From, typConnection)
            typUOMTo = clsProdAltUOM.GetProdAltUOM(lUomID_To, typConnection)
            ' Both units must resolve, otherwise the message shows and nothing is converted.
            If typUOMFrom.ID < 1 Or typUOMTo.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", vbExclamation)
                Exit Function
            End If

            ' A zero target multiplier gives zero instead of dividing by it.
            If typUOMTo.ConversionQty = 0 Then
                GetUnitOfMeasureQty = 0
            Else
                ' Goes through stock on hand units. Example: 2 of a unit with ConversionQty 24
                ' into one with 6 give 2 * 24 / 6 = 8.
                GetUnitOfMeasureQty = decQty_From * typUOMFrom.ConversionQty / typUOMTo.ConversionQty
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function
    ''' <summary>
    ''' Product-based variant; the same unit on both sides returns the quantity as given, with no
    ''' lookup and no zero check.
    ''' </summary>
    Public Overloads Shared Function GetUnitOfMeasureQty(ByVal lParamFromUOMID As Long, ByVal lParamToUOMID As Long, ByVal lProductID As Long,
                                                         ByVal decQuantity As Decimal, typConnection As clsConnectionVars) As Decimal
        ' On an error the result is the unassigned default of zero.
        Try
            If lParamFromUOMID = lParamToUOMID Then
                Return decQuantity
            End If

            Dim typUOMFrom As cls_ProdAltUOM
            Dim typUOMTo As cls_ProdAltUOM

            ' Neither lookup is checked for a found row, so no message is shown; the result
            ' depends only on the two multipliers.
            typUOMFrom = clsProdAltUOM.GetProdAltUOM(typConnection, -1, lProductID, lParamFromUOMID)
            typUOMTo = clsProdAltUOM.GetProdAltUOM(typConnection, -1, lProductID, lParamToUOMID)
            If typUOMTo.ConversionQty = 0 Then
                GetUnitOfMeasureQty = 0
            Else
                ' Example: 5 with multiplier 10 into a unit with multiplier 25 gives 5 * 10 / 25 =
                ' 2.
                GetUnitOfMeasureQty = (decQuantity * typUOMFrom.ConversionQty) / typUOMTo.ConversionQty
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function


    ''' <summary>
    ''' Get Unit Of Measure quantity for from stock on hand quantity.
    ''' This will convert the stock on hand quantity into the point of sale quantity.
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="lToUOMID">Point of Sale unit of measure</param>
    ''' <param name="decQty">Quanity in stock on hand unit of measure</param>
    ''' <returns>Quantity in point of sale unit of measure</returns>
    Public Shared Function GetFromStockOnHandUOMQty(ByVal lToUOMID As Long, ByVal decQty As Decimal, typConnection As clsConnectionVars) As Decimal

        ' Zero for a zero quantity, a zero unit, an unknown unit or an error.
        GetFromStockOnHandUOMQty = 0

        Try
			
			Dim typProdAltUom As New cls_ProdAltUOM
			If decQty = 0 Or lToUOMID = 0 Then Exit Function
			typProdAltUom = clsProdAltUOM.GetProdAltUOM(lToUOMID, typConnection)
			If typProdAltUom.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", vbExclamation)
                Exit Function
            End If

            ' Inverse of GetStockOnHandUOMQty. Example: 36 stock on hand units with ConversionQty
            ' 12 give 3.
            If typProdAltUom.ConversionQty = 0 Then
                GetFromStockOnHandUOMQty = decQty
            Else
                GetFromStockOnHandUOMQty = decQty / typProdAltUom.ConversionQty
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

	''' <summary>
	''' Get Unit Of Measure quantity for from stock on hand quantity.
	''' This will convert the stock on hand quantity into the point of sale quantity.
	''' </summary>
	''' <param name="typConnection"></param>
	''' <param name="lProductID">Product ID</param>
	''' <param name="lParamUOMID">From parameter (UNIT_OF_MEASURE) id</param>
	''' <param name="decQty">Quantity in stock on hand unit of measure</param>
	''' <returns>Quantity in point of sale unit of measure</returns>
	Public Shared Function GetFromStockOnHandUOMQty(ByVal lProductID As Long, ByVal lParamUOMID As Long, ByVal decQty As Decimal, typConnection As clsConnectionVars) As Decimal
		' Zero for a zero quantity, a zero unit, an unknown unit or an error.
		GetFromStockOnHandUOMQty = 0
		Try
			Dim typProdAltUOM As New cls_ProdAltUOM
			Dim lProdAltUOMID As Long = -1

			If decQty = 0 Or lParamUOMID = 0 Then Exit Function

			typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lProdAltUOMID, lProductID, lParamUOMID)

			If typProdAltUOM.ID < 1 Then
				typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", vbExclamation)
			Else
				' A zero multiplier returns the quantity unchanged instead of dividing.
				If typProdAltUOM.ConversionQty = 0 Then
					GetFromStockOnHandUOMQty = decQty
				Else
					' Example: 40 stock on hand units with multiplier 8 give 5.
					GetFromStockOnHandUOMQty = decQty / typProdAltUOM.ConversionQty
				End If
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
	End Function

	''' <summary>
	''' Get Stock On Hand UOM weight 
	''' </summary>
	''' <param name="lProductID"></param>
	''' <returns></returns>
	Public Shared Function GetStockOnHandWeight(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Decimal

        ' Zero when the product has no row for its stock on hand unit, or on error.
        GetStockOnHandWeight = 0

        Try
			Dim strSQL As String = ""

			strSQL = " SELECT Weight FROM "
			strSQL &= " Product"
			' The join keeps only the alternative unit row whose UOMID is the product's stock on
			' hand unit, so Weight comes from that row.
			strSQL &= " INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
			strSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID "
			strSQL &= " WHERE Product.ID = " & lProductID

			Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
				' No row keeps zero and shows no message.
				Case DBConnector.TrueFalseErrorType.True
				Case DBConnector.TrueFalseErrorType.False
					' Only the first row is read.
					GetStockOnHandWeight = dtsTemp.Tables(0).Rows(0).Item("Weight")
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

	''' <summary>
	''' Get parameter kg uom 
	''' </summary>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function GetKGParamUOMID(ByVal typConnection As clsConnectionVars) As Long
		Try
			' While the cached ID stays zero, every call repeats the lookup.
			If _lKGUOMID = 0 Then
				' Two steps: the UOM_TYPE whose code is the KG enum value, then the
				' UNIT_OF_MEASURE whose code is that type ID.
				_lKGTypeID = CLng(typConnection.prmParameters.GetParamID("UOM_TYPE", ManageParameters.SearchParam_Types.NumField1, eUOMType.Kilogram, ManageParameters.SearchParam_SortByTypes.NumField1))
				_lKGUOMID = CLng(typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.NumField1, _lKGTypeID, ManageParameters.SearchParam_SortByTypes.NumField1))
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		' Returned even after an error, so callers get zero or the cached ID.
		Return _lKGUOMID
	End Function

	''' <summary>
	''' Checks if is pallet uom
	''' </summary>
	''' <param name="lUOMID"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function IsPallet(ByVal lUOMID As Long, typConnection As clsConnectionVars) As Boolean
		IsPallet = False
		Try
			Dim typParam As ManageParameters.cls_Param

			typParam = clsParamVar.GetClass(typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, lUOMID, False)

			' FlagField1 of 1 marks a pallet directly, whatever its type.
			If typParam.FlagField1 = 1 Then Return True
			' NumField1 refers to the unit's UOM_TYPE; zero means no type, so not a pallet.
			If typParam.NumField1 = 0 Then Return False

			Return clsParamVar.GetEnum(typConnection, "UOM_TYPE", typParam.NumField1, ManageParameters.ReturnTypes.NumField1, False) = eUOMType.Pallet
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		' Reached only after an exception, which counts as not a pallet.
		Return False
	End Function
End Class
