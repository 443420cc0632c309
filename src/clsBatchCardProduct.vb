' Loads and saves the finished-product lines of a batch card in FML_BatchCardProduct by building
' SQL text and running it through typConnection.dbcConnector. Errors go to
' typConnection.chlHandler. PopulateFinishedProducts selects the card's rows and turns each one
' into an object through Populate_FML_BatchCardProduct. SaveBatchCardProducts picks a delete,
' insert or update statement for each line. Other builders move on-order quantities in WMS_ProdWH
' and recompute completed quantities from FML_BatchCardCompletion. When a builder fails, it
' returns an EXEC LogCriticalError statement in place of the SQL, so running the returned text
' logs the failure.
Imports DBConnector

Public Class clsBatchCardProduct

    ''' <summary>
    ''' Always returns a new object. When the view is missing, or iRow is past the last row, the
    ''' fields keep their defaults, such as ID 0. Each column is assigned by implicit conversion. A
    ''' null column throws, the exception is reported, and the object is returned partly filled.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardProduct(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, _
                            Optional ByVal iRow As Integer = 0) As cls_FML_BatchCardProduct
        Populate_FML_BatchCardProduct = New cls_FML_BatchCardProduct

        Try

            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Function
            End If

            ' With 3 rows, an iRow of 3 or more returns the empty object and reports nothing.
            If iRow >= dtvLines.Count Then
                Exit Function
            End If

            With Populate_FML_BatchCardProduct
                Dim rowV As DataRowView = dtvLines.Item(iRow)
                .ID = rowV("ID")
                .BatchCardID = rowV("BatchCardID")
                .ProductID = rowV("ProductID")
                .EstimatedQty = rowV("EstimatedQty")
                .ProdAltUOMID = rowV("ProdAltUOMID")
                .SOHEstimatedQty = rowV("SOHEstimatedQty")
                .SOHCompletedQty = rowV("SOHCompletedQty")
                .PickedQty = rowV("PickedQty")

                rowV = Nothing
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the statement fails, after reporting the connector's last error, and also
    ''' when an exception is caught.
    ''' </summary>
    Public Shared Function UpdateFML_BatchCardProduct(ByVal typFML_BatchCardProduct As cls_FML_BatchCardProduct, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Update_FML_BatchCardProduct(typFML_BatchCardProduct, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not blnReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' The new row's ID is not read back, so the object keeps ID 0 after the insert.
    ''' </summary>
    Public Shared Function InsertFML_BatchCardProduct(ByVal typFML_BatchCardProduct As cls_FML_BatchCardProduct, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_FML_BatchCardProduct(typFML_BatchCardProduct, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not blnReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' ID is not listed, so the database supplies it. The Double values are formatted with the
    ''' invariant culture so the decimal separator is always a dot. For example, 12.5 stays 12.5 and
    ''' never becomes 12,5, which SQL would read as two values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardProduct(ByVal typFML_BatchCardProduct As cls_FML_BatchCardProduct, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typFML_BatchCardProduct

                strSQL = " INSERT INTO [FML_BatchCardProduct] "
                strSQL += " ( "
                strSQL += "  [BatchCardID] "
                strSQL += ", [ProductID] "
                strSQL += ", [EstimatedQty] "
                strSQL += ", [ProdAltUOMID] "
                strSQL += ", [SOHEstimatedQty] "
                strSQL += ", [SOHCompletedQty] "
                strSQL += ", [PickedQty] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & .BatchCardID & ""
                strSQL += ", " & .ProductID & ""
                strSQL += ", " & Convert.ToString(.EstimatedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += ", " & .ProdAltUOMID & ""
                strSQL += ", " & Convert.ToString(.SOHEstimatedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += ", " & Convert.ToString(.SOHCompletedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += ", " & Convert.ToString(.PickedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += " ) "

            End With

        Catch ex As Exception
            ' Replacing the SQL means the caller never runs a half-built statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Writes every column, BatchCardID included, to the row matched by ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardProduct(ByVal typFML_BatchCardProduct As cls_FML_BatchCardProduct, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typFML_BatchCardProduct

                strSQL = " UPDATE [FML_BatchCardProduct] "
                strSQL += " SET "
                strSQL += "  [BatchCardID] = " & .BatchCardID & ""
                strSQL += ", [ProductID] = " & .ProductID & ""
                strSQL += ", [EstimatedQty] = " & Convert.ToString(.EstimatedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += ", [ProdAltUOMID] = " & .ProdAltUOMID & ""
                strSQL += ", [SOHEstimatedQty] = " & Convert.ToString(.SOHEstimatedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += ", [SOHCompletedQty] = " & Convert.ToString(.SOHCompletedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += ", [PickedQty] = " & Convert.ToString(.PickedQty, System.Globalization.CultureInfo.InvariantCulture) & ""
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    Public Shared Function GetSQL_Delete_FML_BatchCardProduct(ByVal lBatchCardProductID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [FML_BatchCardProduct] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & lBatchCardProductID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended straight after the trailing space of FROM, so it must hold the full
    ''' clause with its WHERE keyword, as PopulateFinishedProducts passes it. An empty string
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardProduct(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [BatchCardID] "
            strSQL += ", [ProductID] "
            strSQL += ", [EstimatedQty] "
            strSQL += ", [ProdAltUOMID] "
            strSQL += ", [SOHEstimatedQty] "
            strSQL += ", [SOHCompletedQty] "
            strSQL += ", [PickedQty] "
            strSQL += " FROM [FML_BatchCardProduct] "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Removes each product's outstanding quantity, SOHEstimatedQty minus SOHCompletedQty, from its
    ''' on-order total in the card's warehouse. For example, estimated 100 and completed 30 lowers
    ''' the total by 70. bWasForecast picks the forecast column, so it has to match the flag used
    ''' when GetSQL_UpdateOnOrderQty added the quantity.
    ''' </summary>
    Public Shared Function GetSQL_RollbackOnOrderQty(ByVal lBatchCardID As Long, ByVal bWasForecast As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = "UPDATE WMS_ProdWH SET "
            If bWasForecast Then
                strSQL += " FcstMfgOnOrderQty = FcstMfgOnOrderQty - (FML_BatchCardProduct.SOHEstimatedQty - FML_BatchCardProduct.SOHCompletedQty) "
            Else
                strSQL += " MfgOnOrderQty = MfgOnOrderQty - (FML_BatchCardProduct.SOHEstimatedQty - FML_BatchCardProduct.SOHCompletedQty) "
            End If
            strSQL += " FROM FML_BatchCardProduct "
            strSQL += " INNER JOIN FML_BatchCard ON FML_BatchCard.ID = FML_BatchCardProduct.BatchCardID "
            strSQL += " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = FML_BatchCardProduct.ProductID AND WMS_ProdWH.WarehouseID = FML_BatchCard.WarehouseID "
            strSQL += " WHERE FML_BatchCardProduct.BatchCardID = " & lBatchCardID
            ' Lines with nothing outstanding are skipped. The closing new line lets a caller
            ' append further statements to this text.
            strSQL += " AND FML_BatchCardProduct.SOHEstimatedQty > 0 AND FML_BatchCardProduct.SOHEstimatedQty > FML_BatchCardProduct.SOHCompletedQty " & vbNewLine

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Mirror of GetSQL_RollbackOnOrderQty: it adds the same outstanding quantity to the on-order
    ''' column that bIsForecast picks, for the card's warehouse.
    ''' </summary>
    Public Shared Function GetSQL_UpdateOnOrderQty(ByVal lBatchCardID As Long, ByVal bIsForecast As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = "UPDATE WMS_ProdWH SET "
            If bIsForecast Then
                strSQL += " FcstMfgOnOrderQty = FcstMfgOnOrderQty + (FML_BatchCardProduct.SOHEstimatedQty - FML_BatchCardProduct.SOHCompletedQty) "
            Else
                strSQL += " MfgOnOrderQty = MfgOnOrderQty + (FML_BatchCardProduct.SOHEstimatedQty - FML_BatchCardProduct.SOHCompletedQty) "
            End If
            strSQL += " FROM FML_BatchCardProduct "
            strSQL += " INNER JOIN FML_BatchCard ON FML_BatchCard.ID = FML_BatchCardProduct.BatchCardID "
            strSQL += " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = FML_BatchCardProduct.ProductID AND WMS_ProdWH.WarehouseID = FML_BatchCard.WarehouseID "
            strSQL += " WHERE FML_BatchCardProduct.BatchCardID = " & lBatchCardID
            strSQL += " AND FML_BatchCardProduct.EstimatedQty > 0 AND FML_BatchCardProduct.SOHEstimatedQty > FML_BatchCardProduct.SOHCompletedQty " & vbNewLine

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Sets each product's SOHCompletedQty to the sum of its completions for this card, converted
    ''' to the product's unit by dbo.ConvertToProductUOM. For example, completions of 5 and 7 give
    ''' 12. The LEFT JOIN with ISNULL sets products with no completions to 0 and does not skip them.
    ''' </summary>
    Public Shared Function GetSQL_UpdateCompletedQty(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " UPDATE FML_BatchCardProduct SET SOHCompletedQty = ISNULL(Lines.TotalCompleted, 0)"
            strSQL += " FROM FML_BatchCardProduct "
            strSQL += " LEFT JOIN ( "
            strSQL += "   SELECT SUM(dbo.ConvertToProductUOM(ProductID, UOMID, ActualQty)) AS TotalCompleted, ProductID FROM FML_BatchCardCompletion WHERE BatchCardID = " & lBatchCardID
            strSQL += "   GROUP BY ProductID "
            strSQL += ") AS Lines ON Lines.ProductID = FML_BatchCardProduct.ProductID "
            strSQL += " WHERE FML_BatchCardProduct.BatchCardID = " & lBatchCardID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' An empty list returns True without touching the database. Each line is stamped with the
    ''' card's ID, so the card must already have its ID before this is called. Each statement runs
    ''' in its own ExecTransaction call. The loop stops at the first failure, and the lines sent
    ''' before it have already been executed.
    ''' </summary>
    Public Shared Function SaveBatchCardProducts(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim blnReturn As Boolean

            If typBatchCard.FinishedProducts.Count = 0 Then Return True

            Dim lBatchStatusID As Long = typBatchCard.StatusID
            Dim lCompletedStatusID As Long = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", 4)

            For i As Integer = 0 To typBatchCard.FinishedProducts.Count - 1
                typBatchCard.FinishedProducts(i).BatchCardID = typBatchCard.ID

                ' The delete flag is checked first, so a line marked deleted is deleted and never
                ' inserted or updated, whatever its ID.
                If typBatchCard.FinishedProducts(i)._IsDeleted Then
                    strSQL = GetSQL_Delete_FML_BatchCardProduct(typBatchCard.FinishedProducts(i).ID, typConnection)
                    ' DELETE
                ElseIf typBatchCard.FinishedProducts(i).ID = 0 Then
                    strSQL = GetSQL_Insert_FML_BatchCardProduct(typBatchCard.FinishedProducts(i), typConnection)
                    ' INSERT
                Else
                    strSQL = GetSQL_Update_FML_BatchCardProduct(typBatchCard.FinishedProducts(i), typConnection)
                    ' UPDATE
                End If

                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                If Not blnReturn Then
                    Exit For
                End If
            Next

            ' Holds the result of the last statement run, which is True only when every line
            ' succeeded.
            Return blnReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds the rows to FinishedProducts without clearing it, so calling this twice on one card
    ''' lists each line twice. An empty result adds nothing, and a query error is only reported.
    ''' </summary>
    Public Shared Sub PopulateFinishedProducts(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars)

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_FML_BatchCardProduct(typConnection, "WHERE BatchCardID = " & typBatchCard.ID)
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim eReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsData)
            Select Case eReturn
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' The view keeps the table's row order, so index i reads row i.
                    Dim ovwView As New DataView(dsData.Tables(0))
                    For i As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                        typBatchCard.FinishedProducts.Add(Populate_FML_BatchCardProduct(ovwView, typConnection, i))
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
