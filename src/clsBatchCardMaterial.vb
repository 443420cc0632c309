' Loads, builds SQL for, and saves the material lines of a batch card. Reading goes from
' GetMaterialLines, which runs the query from GetSQL_FML_BatchCardMaterial. PopulateMaterialLines
' then sizes the card's BatchCardMaterials array and fills each slot through
' Populate_FML_BatchCardMaterial. SaveMaterials deletes every stored line of the card and
' re-inserts the array one statement at a time; the insert lists no ID column. Errors go to
' typConnection.chlHandler.Err_Handler rather than being thrown, and the SQL builders return a
' LogCriticalError call in place of the statement when they fail.
Option Strict Off
Option Explicit On
Public Class clsBatchCardMaterial
    ''' <summary>
    ''' Copies one row of a view built by GetSQL_FML_BatchCardMaterial into a new material object;
    ''' lRow is the zero-based row index. A missing view or table is reported through Err_Handler
    ''' with the connector's last error. An lRow at or past Count is skipped silently. Both cases
    ''' give an object with default values.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardMaterial(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCardMaterial
        Dim typFML_BatchCardMaterial As New cls_FML_BatchCardMaterial
        Dim drvRow As System.Data.DataRowView

        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                'Error Routine
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    typConnection.dbcConnector.GetErrorException(), vbCritical)
            ElseIf dtvView.Count > lRow Then
                drvRow = dtvView.Item(lRow)
                ' Columns assigned directly rely on late-bound conversion under Option Strict Off.
                ' A value that cannot convert throws, the catch logs it, and the object is
                ' returned with only the fields set before that column.
                typFML_BatchCardMaterial.ID = drvRow("ID")
                typFML_BatchCardMaterial.ProductID = drvRow("ProductID")
                typFML_BatchCardMaterial.Quantity = drvRow("Quantity")
                typFML_BatchCardMaterial.UOMID = drvRow("UOMID")
                typFML_BatchCardMaterial.BatchCardID = drvRow("BatchCardID")
                typFML_BatchCardMaterial.LineType = drvRow("LineType")
                ' ToString turns DBNull into an empty string, so text columns read this way do not
                ' throw on nulls.
                typFML_BatchCardMaterial.Notes = drvRow("Notes").ToString
                typFML_BatchCardMaterial.SOHQuantity = drvRow("SOHQuantity")
                typFML_BatchCardMaterial.ProductCost = drvRow("ProductCost")
                ' Underscore fields from here on come from the joined Product and Param tables and
                ' computed columns; neither the insert nor the update SQL writes them back.
                typFML_BatchCardMaterial._NonInventory = Val(drvRow("NonInventory").ToString)
                typFML_BatchCardMaterial._Wastage = gcmlFunction.GetValue(drvRow("Wastage").ToString, 6)
                typFML_BatchCardMaterial._TraceabilityID = Val(drvRow("TraceabilityID").ToString)
                ' The query gives SOHConvQty as 1 when the line's UOM equals the product's stock
                ' UOM and 0 otherwise; SaveMaterials treats 0 as a request to look up the
                ' conversion.
                typFML_BatchCardMaterial._SOHConvQty = gcmlFunction.GetValue(drvRow("SOHConvQty").ToString, 6)
                typFML_BatchCardMaterial._ProductCode = drvRow("ProductCode").ToString
                typFML_BatchCardMaterial._ProductDesc = drvRow("ProductDesc").ToString
                typFML_BatchCardMaterial._UOMCode = drvRow("UOMCode").ToString
                typFML_BatchCardMaterial._UOMDesc = drvRow("UOMDesc").ToString
                typFML_BatchCardMaterial._PackGroupDesc = drvRow("PackGroupDesc").ToString
                typFML_BatchCardMaterial._DGClassDesc = drvRow("DGClassDesc").ToString
                typFML_BatchCardMaterial._UNIDNumber = drvRow("UNIDNumber").ToString
                typFML_BatchCardMaterial._EPGNumber = drvRow("EPGNumber").ToString
                typFML_BatchCardMaterial._HazChem = drvRow("HazChem").ToString
                typFML_BatchCardMaterial._ProductShortDesc = drvRow("ProductShortDesc").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        ' The object is created before the Try, so it is returned even after an error and callers
        ' never receive Nothing from here.
        Return typFML_BatchCardMaterial

    End Function

    ''' <summary>
    ''' Replaces typBatchCard.BatchCardMaterials with one entry per stored line of that card, in
    ''' view order, so any unsaved lines held in the array are discarded.
    ''' </summary>
    Public Shared Sub PopulateMaterialLines(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars)
        Dim typFML_BatchCardMaterial As cls_FML_BatchCardMaterial
        Dim dtvView As DataView

        Try
            dtvView = GetMaterialLines(typBatchCard.ID, typConnection)

            If dtvView Is Nothing Then
                ' ReDim to -1 leaves an empty but non-Nothing array, so callers can read Length
                ' without a null check.
                ReDim typBatchCard.BatchCardMaterials(-1)
                Exit Sub
            End If
            ' Sized exactly to the row count before the loop, so each index from 0 to Count-1
            ' receives one populated object.
            ReDim typBatchCard.BatchCardMaterials(dtvView.Count - 1)
            For lngCounter As Integer = 0 To dtvView.Count - 1
                typFML_BatchCardMaterial = Populate_FML_BatchCardMaterial(dtvView, typConnection, lngCounter)
                typBatchCard.BatchCardMaterials(lngCounter) = typFML_BatchCardMaterial
            Next

        Catch ex As Exception
            ' If an exception arrives after the ReDim, slots the loop has not reached yet stay
            ' Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an INSERT for one line from the object's stored fields. Only Notes passes through
    ''' Str2SQL; the numeric fields are concatenated as their string form.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardMaterial(ByVal typFML_BatchCardMaterial As cls_FML_BatchCardMaterial,
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typFML_BatchCardMaterial
                strSQL = " INSERT INTO [FML_BatchCardMaterial] "
                strSQL &= " ( "
                strSQL &= "  [ProductID] "
                strSQL &= ", [Quantity] "
                strSQL &= ", [UOMID] "
                strSQL &= ", [BatchCardID] "
                strSQL &= ", [LineType] "
                strSQL &= ", [Notes] "
                strSQL &= ", [SOHQuantity] "
                strSQL &= ", [ProductCost] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .ProductID
                strSQL &= ", " & .Quantity
                strSQL &= ", " & .UOMID
                strSQL &= ", " & .BatchCardID
                strSQL &= ", " & .LineType
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", " & .SOHQuantity
                strSQL &= ", " & .ProductCost
                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError naming this method instead
            ' of a half-built statement, so executing the result logs the failure. The other
            ' builders below use the same fallback.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Insert_FML_BatchCardMaterial = strSQL

    End Function

    ''' <summary>
    ''' UPDATE counterpart of the insert, writing the same eight columns and matching a single row
    ''' on .ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardMaterial(ByVal typFML_BatchCardMaterial As cls_FML_BatchCardMaterial,
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typFML_BatchCardMaterial
                strSQL = " UPDATE [FML_BatchCardMaterial] "
                strSQL &= " SET "
                strSQL &= "  [ProductID] = " & .ProductID
                strSQL &= ", [Quantity] = " & .Quantity
                strSQL &= ", [UOMID] = " & .UOMID
                strSQL &= ", [BatchCardID] = " & .BatchCardID
                strSQL &= ", [LineType] = " & .LineType
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [SOHQuantity] = " & .SOHQuantity
                strSQL &= ", [ProductCost] = " & .ProductCost
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Update_FML_BatchCardMaterial = strSQL

    End Function

    ''' <summary>
    ''' Deletes by BatchCardID, not by line ID, so the statement clears every material line of one
    ''' batch card.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardMaterial(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [FML_BatchCardMaterial] "
            strSQL &= " WHERE "
            strSQL &= " [BatchCardID] = " & lBatchCardID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Delete_FML_BatchCardMaterial = strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the last join, so it must carry its own leading space
    ''' and keyword, as GetMaterialLines does with " WHERE BatchCardID = ...".
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardMaterial(ByVal typConnection As clsConnectionVars,
    Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  [FML_BatchCardMaterial].[ID] "
            strSQL &= ", [FML_BatchCardMaterial].[ProductID] "
            strSQL &= ", [FML_BatchCardMaterial].[Quantity] "
            strSQL &= ", [FML_BatchCardMaterial].[UOMID] "
            strSQL &= ", [FML_BatchCardMaterial].[BatchCardID] "
            strSQL &= ", [FML_BatchCardMaterial].[LineType] "
            strSQL &= ", [FML_BatchCardMaterial].[Notes] "
            strSQL &= ", [FML_BatchCardMaterial].[SOHQuantity] "
            strSQL &= ", [FML_BatchCardMaterial].[ProductCost] "

            ' The alias names passed here, such as ProductCode and UOMDesc, must match the column
            ' names Populate_FML_BatchCardMaterial reads.
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_UOM", "P_UOM_ML", "UOMDesc")
            strSQL &= ", Product.NonInventoryItem AS NonInventory "
            strSQL &= ", Product.Wastage "
            strSQL &= ", CAST (0 AS Decimal(18,6)) AS BaseUOMConvQty "
            ' Example: a line entered in the product's SOH UOM gets SOHConvQty 1, and a line in
            ' any other UOM gets 0, to be resolved when the card is saved.
            strSQL &= ", CAST(CASE WHEN FML_BatchCardMaterial.[UOMID] = " & "Product.SOH_UOMID THEN " & vbCrLf
            strSQL &= "      1 " & vbCrLf
            strSQL &= " ELSE "
            strSQL &= "      0 " & vbCrLf
            strSQL &= " END AS Decimal(16,8)) AS SOHConvQty "
            strSQL &= ", P_DGClass.Description AS DGClassDesc "
            strSQL &= ", Product.DGUNIDNumber AS UNIDNumber "
            strSQL &= ", Product.DGEPGNumber AS EPGNumber "
            strSQL &= ", P_PackGroup.Description AS PackGroupDesc "
            strSQL &= ", Product.HazChem "
            strSQL &= ", Product.TraceabilityID "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductShortDesc")
            strSQL &= " FROM [FML_BatchCardMaterial] "
            ' All joins are LEFT joins, so a line keeps its row even when the product, a
            ' translation or a parameter is missing; the lookup columns then come back null.
            strSQL &= " LEFT JOIN Product ON Product.ID = FML_BatchCardMaterial.ProductID "
            strSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            ' The language filter sits in the join condition rather than in a WHERE clause, so
            ' lines without a translation in the current language are not dropped.
            strSQL &= " AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            strSQL &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = FML_BatchCardMaterial.UOMID "
            strSQL &= " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID "
            strSQL &= " AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            strSQL &= " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            strSQL &= " LEFT JOIN Param AS P_PackGroup ON P_PackGroup.ID = Product.DGPackGroupID "

            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Rewrites every line of the card by deleting all stored lines and then inserting each array
    ''' entry. An empty or Nothing array therefore just clears the card's lines and returns the
    ''' delete's result.
    ''' </summary>
    Public Shared Function SaveMaterials(ByVal typBatchCard As cls_FML_BatchCard,
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Dim strSQL As String = ""
        Dim blnOK As Boolean

        Try
            strSQL = GetSQL_Delete_FML_BatchCardMaterial(typBatchCard.ID, typConnection)
            ' If the delete fails, nothing is inserted and False is returned.
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If blnOK = False Then
                Return False
            End If

            'When there are no materials, clear out all the child data
            If typBatchCard.BatchCardMaterials Is Nothing Then
                Return blnOK
            End If
            If typBatchCard.BatchCardMaterials.Length = 0 Then
                Return blnOK
            End If

            With typBatchCard
                For lngRowCount As Integer = 0 To .BatchCardMaterials.Length - 1

                    With .BatchCardMaterials(lngRowCount)
                        ' Each line is tied to this card's ID before its insert, whatever
                        ' BatchCardID it held before.
                        .BatchCardID = typBatchCard.ID
                        ' Zero means the line's UOM differs from the stock UOM (see SOHConvQty in
                        ' the query), so the alternate-UOM conversion for this product and UOM is
                        ' fetched.
                        If ._SOHConvQty = 0 Then
                            Dim lngUOMID As Long = -1
                            Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lngUOMID, .ProductID, .UOMID)
                            ._SOHConvQty = typProdAltUOM.ConversionQty
                        End If
                        ' Example: Quantity 5 in the stock UOM gives 1 × 5 = 5, while Quantity 5
                        ' in a UOM whose ConversionQty is 12 gives 60. The result is stored on the
                        ' object itself as well as in the SQL.
                        .SOHQuantity = CDbl(._SOHConvQty) * .Quantity
                    End With

                    strSQL = GetSQL_Insert_FML_BatchCardMaterial(.BatchCardMaterials(lngRowCount), typConnection)

                    blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If blnOK = False Then
                        ' The first failed insert stops the loop, the lines after it are not
                        ' inserted, and False is returned.
                        Exit For
                    End If
                Next

            End With

            Return blnOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            ' Exceptions are logged and reported as False, the same as a failed statement.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a view over this card's material lines. On a query error it logs and returns an
    ''' empty DataView with no table, which Populate_FML_BatchCardMaterial reports as an error if
    ''' asked to read it.
    ''' </summary>
    Public Shared Function GetMaterialLines(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim strSQL As String = ""
        Dim dtsData As DataSet
        Dim dtvData As New DataView

        Try
            strSQL = GetSQL_FML_BatchCardMaterial(typConnection, " WHERE BatchCardID = " & lBatchCardID)

            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            'If the last query failed, log the error and return an empty view
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             typConnection.dbcConnector.GetErrorException(), vbCritical)
                Return dtvData
            End If
            gcmlFunction.SetDefault(dtsData, "")
            dtvData = New DataView(dtsData.Tables(0))

            Return dtvData

        Catch ex As Exception
            ' dtvData still holds whatever view was built before the exception, normally the empty
            ' one created at the start.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return dtvData
    End Function

End Class
