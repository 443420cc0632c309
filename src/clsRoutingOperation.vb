' Converts rows of the MFG_RoutingOperation table to cls_MFG_RoutingOperation objects and back,
' and builds the SQL text that reads, inserts, updates, deletes and copies those rows. Reads go
' from GetRoutingOperationLines or GetRoutingOperationLine through GetSQL_MFG_RoutingOperation and
' dbcConnector.GetDataSet into a DataView sorted by OperationNo, and GetRoutingOperationLine then
' passes that view to Populate_MFG_RoutingOperation. Saves go through SaveRoutingOperations, which
' runs the delete builder for the whole routing detail and then the insert builder once per line.
' Every method is Shared and takes a clsConnectionVars whose dbcConnector runs the SQL and whose
' chlHandler reports errors. The column lists in the select, insert, update and copy builders and
' in Populate must be kept in step.
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Holds no state of its own, so every call depends only on its arguments and on the connection
''' object it is given.
''' </summary>
Public Class clsRoutingOperation
    ''' <summary>
    ''' Copies row lRow of the view into a new object, and lRow counts positions in the view's
    ''' current sort order, so the default 0 is the row with the lowest OperationNo when the view is
    ''' sorted that way. On any failure the object is still returned, holding whatever fields were
    ''' set before the failure.
    ''' </summary>
    Public Shared Function Populate_MFG_RoutingOperation(dtvView As DataView, typConnection As clsConnectionVars, _
                                                          Optional lRow As Long = 0) As cls_MFG_RoutingOperation
        Dim clsRoutingOperation As New cls_MFG_RoutingOperation
        Try

            ' Exits to the Return with a blank object, and reports the connector's last stored
            ' error because there is no exception here.
            If dtvView Is Nothing Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            ' An lRow past the end of the view throws here and is handled by the Catch.
            With dtvView(lRow)
                clsRoutingOperation.ID = CType(.Item("ID"), Long)
                ' The select returns OperationNo as Decimal(18,6), and CType to Integer rounds any
                ' fraction to the nearest whole number, with halves going to the even neighbour,
                ' so 10.5 becomes 10 and 11.5 becomes 12.
                clsRoutingOperation.OperationNo = CType(.Item("OperationNo"), Integer)
                clsRoutingOperation.WorkCentreID = CType(.Item("WorkCentreID"), Long)
                ' ToString turns a DBNull into an empty string. The CType reads around it end in
                ' the Catch when the column holds DBNull.
                clsRoutingOperation.OperationDesc = .Item("OperationDesc").ToString
                clsRoutingOperation.SetupHours = CType(.Item("SetupHours"), Double)
                clsRoutingOperation.FabricationHours = CType(.Item("FabricationHours"), Double)
                clsRoutingOperation.RoutingDetailID = CType(.Item("RoutingDetailID"), Long)
                clsRoutingOperation.BOMNodeID = CType(.Item("BOMNodeID"), Long)
                clsRoutingOperation.ProductID = CType(.Item("ProductID"), Long)
                clsRoutingOperation.Quantity = CType(.Item("Quantity"), Double)
                clsRoutingOperation.ProductDesc = .Item("ProductDesc").ToString
                clsRoutingOperation.ProcessUnitCost = CType(.Item("ProcessUnitCost"), Double)
                clsRoutingOperation.ProcessTotalCost = CType(.Item("ProcessTotalCost"), Double)
                clsRoutingOperation.DrawingReference = CType(.Item("DrawingReference"), String)
                clsRoutingOperation.UnitLength = CType(.Item("UnitLength"), Decimal)
                clsRoutingOperation.UnitWidth = CType(.Item("UnitWidth"), Decimal)
                clsRoutingOperation.UnitCount = CType(.Item("UnitCount"), Decimal)
                clsRoutingOperation.OperationTypeID = CType(.Item("OperationTypeID"), Long)
                clsRoutingOperation.CommentID = CType(.Item("CommentID"), Long)
                clsRoutingOperation.BlockText = .Item("BlockText").ToString
                clsRoutingOperation.MoveTo = .Item("MoveTo").ToString
                ' The field is reset first and set only when the value exists, so an operation
                ' whose left-joined work centre is missing keeps Nothing here.
                clsRoutingOperation._WorkCentreDirectHour = Nothing
                If Not IsDBNull(.Item("WorkCentreDirectHour")) Then
                    clsRoutingOperation._WorkCentreDirectHour = CType(.Item("WorkCentreDirectHour"), Decimal)
                End If
                clsRoutingOperation._WorkCentreOverHead = Nothing
                ' DataTable column lookup ignores case when there is no exact match, so this name
                ' finds the WorkCentreOverhead alias from the select.
                If Not IsDBNull(.Item("WorkCentreOverHead")) Then
                    clsRoutingOperation._WorkCentreOverHead = CType(.Item("WorkCentreOverHead"), Decimal)
                End If

                clsRoutingOperation._ProductCode = .Item("ProductCode").ToString
                clsRoutingOperation._WorkCentreCode = .Item("WorkCentreCode").ToString
                clsRoutingOperation._OperationType = .Item("OperationTypeCode").ToString
                ' ReferenceCode is read only for lines that point at a standard comment. For any
                ' other line the field keeps its initial value.
                If clsRoutingOperation.CommentID > 0 Then
                    clsRoutingOperation._ReferenceCode = .Item("ReferenceCode").ToString
                End If

                ' The select wraps this column in isnull(..., 0), so rows from that query never
                ' hold DBNull here.
                clsRoutingOperation._ProductWastagePercent = CType(.Item("ProductWastagePercent"), Decimal)

            End With

        Catch ex As Exception
            ' Reports the exception and falls through, so the caller receives a partly filled
            ' object instead of Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return clsRoutingOperation
    End Function

    ''' <summary>
    ''' Builds one INSERT statement from the object's fields. Nothing is executed here, and the
    ''' caller runs the returned text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_RoutingOperation(typMFG_RoutingOperation As cls_MFG_RoutingOperation, _
                                                              typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typMFG_RoutingOperation

                strSQL = " INSERT INTO [MFG_RoutingOperation] "
                strSQL += " ( "

                strSQL += "  [OperationNo] "
                strSQL += ", [WorkCentreID] "
                strSQL += ", [OperationDesc] "
                strSQL += ", [SetupHours] "
                strSQL += ", [FabricationHours] "
                strSQL += ", [RoutingDetailID] "
                strSQL += ", [BOMNodeID] "
                strSQL += ", [ProductID] "
                strSQL += ", [Quantity] "
                strSQL += ", [ProductDesc] "
                strSQL += ", [ProcessUnitCost] "
                strSQL += ", [ProcessTotalCost] "
                strSQL += ", [DrawingReference] "
                strSQL += ", [UnitLength] "
                strSQL += ", [UnitWidth] "
                strSQL += ", [UnitCount] "
                strSQL += ", [OperationTypeID] "
                strSQL += ", [CommentID] "
                strSQL += ", [BlockText] "
                strSQL += ", [MoveTo] "

                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "


                ' The values must follow the column list above one to one. String fields go
                ' through Str2SQL, and fractional numbers are formatted with the invariant
                ' culture. ID is not supplied.
                strSQL &= "  " & .OperationNo
                strSQL &= ", " & .WorkCentreID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OperationDesc)
                ' With the invariant culture a value such as 1.5 is always written as 1.5. A
                ' culture that uses a comma would produce 1,5, which would split into two values
                ' and shift every later column.
                strSQL &= ", " & .SetupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .FabricationHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .RoutingDetailID
                strSQL &= ", " & .BOMNodeID
                strSQL &= ", " & .ProductID
                strSQL &= ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                strSQL &= ", " & .ProcessUnitCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ProcessTotalCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                strSQL &= ", " & .UnitLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .UnitWidth.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .UnitCount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .OperationTypeID
                strSQL &= ", " & .CommentID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BlockText)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MoveTo)

                strSQL += " ) "

            End With
        Catch ex As Exception
            ' Replaces the partial text with a call to the LogCriticalError procedure that carries
            ' this method's name, so the caller still receives one complete statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' <summary>
    ''' Builds an UPDATE that rewrites every data column of the row whose ID matches the object's
    ''' ID. The SET list uses the same columns and formatting as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_RoutingOperation(typMFG_RoutingOperation As cls_MFG_RoutingOperation, _
                                                                  typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typMFG_RoutingOperation

                strSQL = " UPDATE [MFG_RoutingOperation] "
                strSQL += " SET "


                strSQL &= "  [OperationNo] = " & .OperationNo
                strSQL &= ", [WorkCentreID] = " & .WorkCentreID
                strSQL &= ", [OperationDesc] = " & typConnection.dbcConnector.Str2SQL(.OperationDesc)
                strSQL &= ", [SetupHours] = " & .SetupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [FabricationHours] = " & .FabricationHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [RoutingDetailID] = " & .RoutingDetailID
                strSQL &= ", [BOMNodeID] = " & .BOMNodeID
                strSQL &= ", [ProductID] = " & .ProductID
                strSQL &= ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                strSQL &= ", [ProcessUnitCost] = " & .ProcessUnitCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ProcessTotalCost] = " & .ProcessTotalCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [DrawingReference] = " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                strSQL &= ", [UnitLength] = " & .UnitLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [UnitWidth] = " & .UnitWidth.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [UnitCount] = " & .UnitCount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [OperationTypeID] =" & .OperationTypeID
                strSQL &= ", [CommentID] = " & .CommentID
                strSQL &= ", [BlockText] = " & typConnection.dbcConnector.Str2SQL(.BlockText)
                strSQL &= ", [MoveTo] = " & typConnection.dbcConnector.Str2SQL(.MoveTo)
                ' These pieces produce a key clause such as WHERE [ID] = 42, built from the
                ' object's ID with no quoting.
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' The key is RoutingDetailID, not ID, so this removes every operation line of one routing
    ''' detail. SaveRoutingOperations relies on this before it re-inserts the lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_RoutingOperation(lRoutingDetailID As Long, typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            strSQL = " DELETE FROM [MFG_RoutingOperation] "
            strSQL += " WHERE "
            strSQL &= " [RoutingDetailID] = " & lRoutingDetailID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function


    ''' <summary>
    ''' sCondition is appended word for word after the last join. It must therefore start with WHERE
    ''' and may carry an ORDER BY, as both loaders pass. An empty condition selects every row of the
    ''' table.
    ''' </summary>
    Public Shared Function GetSQL_MFG_RoutingOperation(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL += "  [MFG_RoutingOperation].[ID] "
            ' The cast makes OperationNo a decimal column in the DataSet, so sorting the view on
            ' it gives numeric order, with 2 before 10.
            strSQL += ", CAST([MFG_RoutingOperation].[OperationNo] AS Decimal(18,6)) AS OperationNo "
            strSQL += ", [MFG_RoutingOperation].[OperationTypeID] "
            strSQL += ", [MFG_RoutingOperation].[CommentID] "
            strSQL += ", [MFG_RoutingOperation].[BlockText] "
            strSQL += ", [MFG_RoutingOperation].[WorkCentreID] "
            strSQL += ", [MFG_RoutingOperation].[OperationDesc] "
            strSQL += ", [MFG_RoutingOperation].[SetupHours] "
            strSQL += ", [MFG_RoutingOperation].[FabricationHours] "
            strSQL += ", [MFG_RoutingOperation].[RoutingDetailID] "
            strSQL += ", [MFG_RoutingOperation].[BOMNodeID] "
            strSQL += ", [MFG_RoutingOperation].[ProductID] "
            strSQL += ", [MFG_RoutingOperation].[Quantity] "
            strSQL += ", [MFG_RoutingOperation].[ProductDesc] "
            strSQL += ", [MFG_RoutingOperation].[ProcessUnitCost] "
            strSQL += ", [MFG_RoutingOperation].[ProcessTotalCost] "
            strSQL += ", [MFG_RoutingOperation].[DrawingReference] "
            strSQL += ", [MFG_RoutingOperation].[UnitLength] "
            strSQL += ", [MFG_RoutingOperation].[UnitWidth] "
            strSQL += ", [MFG_RoutingOperation].[UnitCount] "
            ' This is the product's stock unit code, taken from the Param join further down. It is
            ' an empty string when the product or its unit is missing.
            strSQL += ", isNull(PUOM.Code, '') as UOMCode "
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreDesc")
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            ' Wastage defaults to 0 so that the check in GetRoutingOperationLines skips products
            ' with no wastage.
            strSQL += ", isnull(Product.Wastage, 0) as ProductWastagePercent "
            ' Creates a placeholder column so that GetRoutingOperationLines has somewhere to
            ' record the wastage percent it applied to each row. The value stays 0.0 when no
            ' wastage is applied.
            strSQL += ", 0.0 as WastagePercentApplied "

            strSQL += ", [MFG_WorkCentre].[DirectHour] AS WorkCentreDirectHour "
            strSQL += ", [MFG_WorkCentre].[OverheadPerc] AS WorkCentreOverhead "
            strSQL += ", [MFG_WorkCentre].[Offsite] "
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "R_OperationType", "R_OperationType_ML", "OperationTypeCode")

            ' Gives every row the constant 'Operation' in the GridType column.
            strSQL += ", 'Operation' AS GridType "

            ' The three CASE blocks choose values by operation type. ROUTING_OPERATION_TYPE
            ' entries 1, 2 and 3 are resolved through clsParamVar.GetID while the text is built,
            ' and their IDs are written into the SQL, which takes nine GetID calls per build. Type
            ' 1 takes product data, type 2 takes standard comment data, and type 3 takes the
            ' line's own columns. An OperationTypeID that matches none of the three yields NULL,
            ' because no CASE has an ELSE.
            strSQL += ", CASE [MFG_RoutingOperation].[OperationTypeID] " & vbCrLf
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 1, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            ' Here GetSQL_MLField is called with an empty alias, and the enclosing CASE supplies
            ' the ReferenceCode alias instead.
            strSQL += clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "")
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 2, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            strSQL += "       [MFG_StdComment].[Code] " & vbCrLf
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 3, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            strSQL += "       '' " & vbCrLf
            strSQL += "  END AS ReferenceCode " & vbCrLf
            strSQL += ", CASE [MFG_RoutingOperation].[OperationTypeID] " & vbCrLf
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 1, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            strSQL += clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "")
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 2, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            strSQL += "       [MFG_StdComment].[Description] " & vbCrLf
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 3, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            strSQL += "       [MFG_RoutingOperation].[OperationDesc] " & vbCrLf
            strSQL += "  END AS ReferenceDesc "

            strSQL += ", CASE [MFG_RoutingOperation].[OperationTypeID] " & vbCrLf
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 1, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            ' Product lines have no block text to display, so they show an empty string.
            strSQL += "     '' "
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 2, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            strSQL += "       [MFG_StdComment].[BlockText] " & vbCrLf
            strSQL += "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", 3, CType(4, ManageParameters.ReturnTypes), False) & " THEN " & vbCrLf
            strSQL += "       [MFG_RoutingOperation].[BlockText] " & vbCrLf
            strSQL += "  END AS DisplayBlockText "

            strSQL += ", [MFG_RoutingOperation].[MoveTo] "
            ' Every join is a LEFT JOIN, so an operation line is still returned when its work
            ' centre, product, comment, type or unit is missing, and the columns from the missing
            ' side are NULL.
            strSQL += " FROM [MFG_RoutingOperation] "
            strSQL += " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = MFG_RoutingOperation.WorkCentreID "
            strSQL += " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
            ' The current language ID goes into the join condition rather than into WHERE, so a
            ' missing translation leaves the multilingual columns NULL without dropping the row.
            strSQL += " AND MFG_WorkCentre_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            strSQL += " LEFT JOIN Product ON Product.ID = MFG_RoutingOperation.ProductID "
            strSQL += " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = "
            strSQL += typConnection.chlHandler.Language.CurrentLanguageID & ")"
            strSQL += " LEFT JOIN [MFG_StdComment] ON [MFG_StdComment].[ID] = [MFG_RoutingOperation].[CommentID] "
            strSQL += " LEFT JOIN [MFG_StdComment_ML] ON ([MFG_StdComment_ML].[StdCommentID] = [MFG_StdComment].[ID] "
            strSQL += " AND [MFG_StdComment_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            strSQL += " LEFT JOIN [Param] AS [R_OperationType] ON [R_OperationType].[ID] = [MFG_RoutingOperation].[OperationTypeID] "
            strSQL += " LEFT JOIN [Param_ML] AS [R_OperationType_ML] ON ([R_OperationType_ML].[ParamID] = [R_OperationType].[ID] "
            strSQL += " AND [R_OperationType_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            ' A second alias of Param, PUOM, resolves the product's stock unit for the UOMCode
            ' column.
            strSQL += " LEFT JOIN [Param] AS [PUOM] ON [PUOM].[ID] = Product.SOH_UOMID "

            'Conditions

            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_CopyRoutingOperation(lRoutingID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            ' In T-SQL @@IDENTITY holds the last identity value created in the session. Here that
            ' value is the new routing detail's ID, and it becomes the parent of the copied lines.
            strSQL += vbCrLf & " SET @RoutingID = @@IDENTITY " & vbCrLf

            strSQL += "INSERT INTO MFG_RoutingOperation(  "
            strSQL += "  [OperationNo] "
            strSQL += ", [WorkCentreID] "
            strSQL += ", [OperationDesc] "
            strSQL += ", [SetupHours] "
            strSQL += ", [FabricationHours] "
            strSQL += ", [RoutingDetailID] "
            strSQL += ", [BOMNodeID] "
            strSQL += ", [ProductID] "
            strSQL += ", [Quantity] "
            strSQL += ", [ProductDesc] "
            strSQL += ", [ProcessUnitCost] "
            strSQL += ", [ProcessTotalCost] "
            strSQL += ", [DrawingReference] "
            strSQL += ", [UnitLength] "
            strSQL += ", [UnitWidth] "
            strSQL += ", [UnitCount] "
            strSQL += ", [OperationTypeID] "
            strSQL += ", [CommentID] "
            strSQL += ", [BlockText] "
            strSQL += ", [MoveTo] "
            strSQL += " )" & vbCrLf

            strSQL += " SELECT "
            strSQL += "  [OperationNo] "
            strSQL += ", [WorkCentreID] "
            strSQL += ", [OperationDesc] "
            strSQL += ", [SetupHours] "
            strSQL += ", [FabricationHours] "
            ' The new parent ID takes the place of the source RoutingDetailID. Every other column
            ' is copied unchanged, and each copy receives its own new ID from the table.
            strSQL += ", @RoutingID "
            strSQL += ", [BOMNodeID] "
            strSQL += ", [ProductID] "
            strSQL += ", [Quantity] "
            strSQL += ", [ProductDesc] "
            strSQL += ", [ProcessUnitCost] "
            strSQL += ", [ProcessTotalCost] "
            strSQL += ", [DrawingReference] "
            strSQL += ", [UnitLength] "
            strSQL += ", [UnitWidth] "
            strSQL += ", [UnitCount] "
            strSQL += ", [OperationTypeID] "
            strSQL += ", [CommentID] "
            strSQL += ", [BlockText] "
            strSQL += ", [MoveTo] "

            strSQL += " FROM MFG_RoutingOperation WHERE RoutingDetailID = " & lRoutingID
        Catch ex As Exception
            ' The statement built so far is replaced with a LogCriticalError call, as in the other
            ' builders.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' <summary>
    ''' Loads every operation line of a routing detail in OperationNo order as a DataView. When
    ''' bApplyWastage is set, it inflates each line's Quantity by the product's wastage percent in
    ''' memory only. Only a query error returns Nothing, and a detail with no lines gives an empty
    ''' view.
    ''' </summary>
    Public Shared Function GetRoutingOperationLines(ByVal lRoutingDetailID As Long, typConnection As clsConnectionVars, bApplyWastage As Boolean) As DataView
        Try
            Dim strSQL As String = ""
            Dim dsTemp As DataSet
            Dim dtvRes As DataView = Nothing
            Dim dQuantity As Decimal = 0.0
            Dim dWastage As Decimal = 0.0


            strSQL = GetSQL_MFG_RoutingOperation(typConnection, "WHERE MFG_RoutingOperation.RoutingDetailID = " & lRoutingDetailID & " ORDER BY OperationNo")
            dsTemp = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Only the Error result stops the method. An empty result carries on and yields a view
            ' with no rows.
            If typConnection.dbcConnector.DatasetIsEmpty(dsTemp) = TrueFalseErrorType.Error Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            gcmlFunction.SetDefault(dsTemp, "")

            ' Overrides any default on OperationNo, so rows added to this table later start with
            ' no operation number.
            dsTemp.Tables(0).Columns("OperationNo").DefaultValue = Nothing

            If bApplyWastage Then
                For Each row As DataRow In dsTemp.Tables(0).Rows
                    dWastage = Val(row.Item("ProductWastagePercent"))
                    dQuantity = Val(row.Item("Quantity"))


                    ' Only a positive wastage changes the line. A zero or negative percent leaves
                    ' Quantity as loaded and WastagePercentApplied at 0.0.
                    If row.Item("ProductWastagePercent") > 0 Then
                        ' Quantity is multiplied by 1 plus wastage / 100. For example, 10 with 5%
                        ' wastage gives 10 × 1.05 = 10.5, and 3 with 12.5% gives 3.375. The result
                        ' is then rounded to three decimals, with halves going to the even digit.
                        dQuantity = CDec(dQuantity * (1 + ((CDec(dWastage) * 0.01))))
                        dQuantity = Math.Round(dQuantity, 3)
                        row.Item("Quantity") = dQuantity
                        ' Records the percent used, so the inflated Quantity can be traced back to
                        ' its wastage figure.
                        row.Item("WastagePercentApplied") = dWastage
                    End If
                Next
            End If


            ' The view is built after the wastage pass, so it shows the adjusted quantities.
            dtvRes = New DataView(dsTemp.Tables(0))
            dtvRes.Sort = "OperationNo"

            Return dtvRes
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the single operation line with the given ID and turns it into an object. When no row
    ''' matches, or on an error, the blank object created here is returned instead of Nothing.
    ''' </summary>
    Public Shared Function GetRoutingOperationLine(ByVal lRoutingOperationID As Long, typConnection As clsConnectionVars) As cls_MFG_RoutingOperation
        Dim typRoutingOperationDetail As New cls_MFG_RoutingOperation
        Try
            Dim strSQL As String = ""
            Dim dsTemp As DataSet
            Dim dtvRes As DataView = Nothing

            strSQL = GetSQL_MFG_RoutingOperation(typConnection, "WHERE MFG_RoutingOperation.ID = " & lRoutingOperationID & " ORDER BY OperationNo")
            dsTemp = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                ' When no row matches, the method leaves without calling Populate, whose row
                ' access would otherwise fail on an empty view.
                Case TrueFalseErrorType.True
                    Exit Try
                Case Else
            End Select
            gcmlFunction.SetDefault(dsTemp, "")

            dsTemp.Tables(0).Columns("OperationNo").DefaultValue = Nothing

            dtvRes = New DataView(dsTemp.Tables(0))
            dtvRes.Sort = "OperationNo"
            ' Populate reads view row 0, which is the only row an ID lookup can return.
            typRoutingOperationDetail = Populate_MFG_RoutingOperation(dtvRes, typConnection)
            Return typRoutingOperationDetail
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRoutingOperationDetail
    End Function

#Region " Save and Delete "

    ''' <summary>
    ''' Replaces all stored operation lines of a routing detail with the lines held in the object.
    ''' It deletes every existing line for that detail and then inserts each line in array order.
    ''' Each statement goes through its own ExecTransaction call.
    ''' </summary>
    Public Shared Function SaveRoutingOperations(typRoutingDetails As cls_MFG_RoutingDetail, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim sSql As String = ""

            sSql = GetSQL_Delete_MFG_RoutingOperation(typRoutingDetails.ID, typConnection)

            ' Stops before any insert when the delete does not succeed, so the stored lines are
            ' left as they were.
            bResult = typConnection.dbcConnector.ExecTransaction(sSql)

            If Not bResult Then
                Return False
            End If

            ' A Nothing or empty OperationLines array leaves the detail with no lines at all,
            ' because the delete has already run, and this counts as success.
            If typRoutingDetails.OperationLines Is Nothing Then
                Return True
            End If

            If typRoutingDetails.OperationLines.Length = 0 Then
                Return True
            End If

            For i As Integer = 0 To typRoutingDetails.OperationLines.Length - 1
                ' This overwrites RoutingDetailID on the caller's own line objects, so lines taken
                ' from another or a new detail are attached to this one.
                typRoutingDetails.OperationLines(i).RoutingDetailID = typRoutingDetails.ID 'assign the actual routing detail id

                sSql = GetSQL_Insert_MFG_RoutingOperation(typRoutingDetails.OperationLines(i), typConnection)

                bResult = typConnection.dbcConnector.ExecTransaction(sSql)

                ' The first failed insert ends the loop and returns False, with the delete and the
                ' earlier inserts already run.
                If Not bResult Then
                    Exit For
                End If
            Next

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception. The method returns whatever bResult held when the
        ' exception occurred.
        Return bResult
    End Function
#End Region

End Class
