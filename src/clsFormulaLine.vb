''' <summary>
''' Maps formula lines between the FML_FormulaLine table and cls_FML_FormulaLine objects, and builds
''' the data views used to show a formula's parts. GetSQL_FML_FormulaLine builds a SELECT that joins
''' each line to its product, unit and dangerous-goods parameters and linked formula.
''' GetFormulaLines runs that SELECT for one formula. Populate_FML_FormulaLine then turns one row of
''' the result into an object, and the insert, update and delete builders turn an object back into
''' SQL text. The shared country-of-origin property ID is looked up by GetFormulaLines and read by
''' the SELECT builder, so the lookup must happen before a query that asks for country of origin.
''' Every method reports exceptions through the connection's handler instead of throwing.
''' </summary>
Public Class clsFormulaLine

    ''' <summary>
    ''' Cached ID of the QA master property whose Property is 'CountryOfOrigin'. It is shared by all
    ''' callers for the life of the process. Zero means it has not been found yet, so
    ''' GetFormulaLines keeps retrying the lookup until a row comes back. GetSQL_FML_FormulaLine
    ''' splices the cached value into its country-of-origin subquery.
    ''' </summary>
    Private Shared _lCountryOriginMasterID As Long
    Public Shared Function Populate_FML_FormulaLine(dtvView As DataView, typConnection As clsConnectionVars, _
            Optional iRow As Integer = 0) _
            As cls_FML_FormulaLine
        ' The new object is the return value on every early exit and on a caught exception.
        ' Callers therefore always get an instance, but it may be empty or only partly filled.
        Populate_FML_FormulaLine = New cls_FML_FormulaLine
        Try

            ' A missing view or table is reported as a critical error using the connector's last
            ' stored exception, and an empty line is returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
            ' A row index past the end is not an error. For example, with iRow = 3 and a view of 3
            ' rows, the caller quietly gets a blank line.
            If dtvView.Count <= iRow Then
                Exit Function
            End If
            With dtvView(iRow)

                ' The core columns are assigned straight from the row without ToString or Val. A
                ' DBNull in any of them raises a cast exception, which the Catch handles, leaving
                ' the fields after it unset.
                Populate_FML_FormulaLine.ID = .Item("ID")

                Populate_FML_FormulaLine.FormulaID = .Item("FormulaID")

                Populate_FML_FormulaLine.ParentID = .Item("ParentID")

                Populate_FML_FormulaLine.TopLevel = .Item("TopLevel")

                Populate_FML_FormulaLine.SortingPosition = .Item("SortingPosition")

                Populate_FML_FormulaLine.MixHeading = .Item("MixHeading")

                Populate_FML_FormulaLine.MixName = .Item("MixName").ToString

                Populate_FML_FormulaLine.ProductID = .Item("ProductID")

                Populate_FML_FormulaLine.Quantity = .Item("Quantity")

                Populate_FML_FormulaLine.UOMID = .Item("UOMID")

                Populate_FML_FormulaLine.Level = .Item("Level")

                Populate_FML_FormulaLine.OtherFormulaID = .Item("OtherFormulaID")

                Populate_FML_FormulaLine.IsPackaging = .Item("IsPackaging")

                Populate_FML_FormulaLine.IsPrePack = .Item("IsPrePack")

                Populate_FML_FormulaLine.ParentProductID = .Item("ParentProductID")

                ' The joined lookup columns go through ToString or Val. The SELECT uses LEFT
                ' JOINs, so a line with no matching product or parameter yields DBNull here, which
                ' becomes "" or 0 rather than an exception.
                Populate_FML_FormulaLine._UOMCode = .Item("UOMCode").ToString
                Populate_FML_FormulaLine._UOMDesc = .Item("UOMDescription").ToString

                Populate_FML_FormulaLine._ProductCode = .Item("ProductCode").ToString
                Populate_FML_FormulaLine._ProductDesc = .Item("ProductDesc").ToString

                Populate_FML_FormulaLine._DGClassDesc = .Item("DGClassDesc").ToString
                Populate_FML_FormulaLine._UNIDNumber = .Item("UNIDNumber").ToString
                Populate_FML_FormulaLine._EPGNumber = .Item("EPGNumber").ToString
                Populate_FML_FormulaLine._HazChem = .Item("HazChem").ToString
                Populate_FML_FormulaLine._PackGroupDesc = .Item("PackGroupDesc").ToString
                Populate_FML_FormulaLine._SpecificGravity = gcmlFunction.GetValue(.Item("SpecificGravity").ToString, 6)
                ' This reads the NonInventory alias; the query also returns the same product
                ' column under its own name.
                Populate_FML_FormulaLine._NonInventory = Val(.Item("NonInventory").ToString)
                Populate_FML_FormulaLine._Wastage = gcmlFunction.GetValue(.Item("Wastage").ToString, 6)
                Populate_FML_FormulaLine._SOH_UOMID = Val(.Item("SOH_UOMID").ToString)
                Populate_FML_FormulaLine._TraceabilityID = Val(.Item("TraceabilityID").ToString)
                Populate_FML_FormulaLine._ProductShortDesc = .Item("ProductShortDesc").ToString

                ' IsAddedFormula is a constant 1 or 0 column written into the SELECT by
                ' GetSQL_FML_FormulaLine, so this is True only when the lines were fetched as an
                ' added formula.
                Populate_FML_FormulaLine._IsAddedFormula = Val(.Item("IsAddedFormula").ToString) = 1

                Populate_FML_FormulaLine._OtherFormulaVersion = Val(.Item("OtherFormulaVersion").ToString)
                Populate_FML_FormulaLine._OtherFormulaCode = .Item("OtherFormulaCode").ToString
                Populate_FML_FormulaLine._OtherFormulaDesc = .Item("OtherFormulaDesc").ToString

                ' Keeps the quantity as loaded, so later edits to Quantity can still be compared
                ' with the stored value.
                Populate_FML_FormulaLine._OrigQuantity = Populate_FML_FormulaLine.Quantity

                Populate_FML_FormulaLine._Storage_UOMID = Val(.Item("Storage_UOMID").ToString)

                Populate_FML_FormulaLine._IsMakeItem = Val(.Item("MakeItem").ToString) = 1
                Populate_FML_FormulaLine._DefaultFormulaID = Val(.Item("DefaultFormulaID").ToString)
                ' Views built from GetSQL_FML_FormulaLine carry OrigID, the database ID of the
                ' line. When GetFormulaLines renumbers an added formula, OrigID keeps the real ID
                ' while ID holds the new one. For example, ID 11 with OrigID 5. Views without the
                ' column fall back to ID.
                If dtvView.Table.Columns.Contains("OrigID") Then
                    Populate_FML_FormulaLine._OrigID = Val(.Item("OrigID").ToString)
                Else
                    Populate_FML_FormulaLine._OrigID = Populate_FML_FormulaLine.ID
                End If

                Populate_FML_FormulaLine._IsConsumable = Val(.Item("IsConsumable").ToString) = 1
                Populate_FML_FormulaLine._UnitCost = gcmlFunction.GetValue(.Item("UnitCost").ToString, 6)

                ' The query always returns '' for FormulaCode. GetFormulaLines fills it in only
                ' for added formulas, so it is blank for a formula's own lines.
                Populate_FML_FormulaLine._FormulaCode = .Item("FormulaCode").ToString

                ' This is '' unless the query was built with bGetCountryOrigin. Even then it is
                ' blank for top-level lines and for lines with ProductID 0.
                Populate_FML_FormulaLine._CountryOfOrigin = .Item("CountryOfOrigin").ToString
                Populate_FML_FormulaLine._IsPrototypeFlag = Val(.Item("IsPrototypeFlag").ToString)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_FML_FormulaLine(typFML_FormulaLine As cls_FML_FormulaLine, typConnection As clsConnectionVars) As String

        ' The function returns "" if the With block is never reached. On failure it returns a
        ' LogCriticalError call, so a caller that executes the result runs the logging procedure
        ' instead of the insert.
        GetSQL_Insert_FML_FormulaLine = ""

        Try
            With typFML_FormulaLine
                GetSQL_Insert_FML_FormulaLine = " INSERT INTO [FML_FormulaLine] "
                GetSQL_Insert_FML_FormulaLine &= " ( "
                ' ID is left out of both lists. The column list and the value list below must stay
                ' in the same order, because values are matched to columns by position.
                GetSQL_Insert_FML_FormulaLine &= "  [FormulaID] "
                GetSQL_Insert_FML_FormulaLine &= ", [ParentID] "
                GetSQL_Insert_FML_FormulaLine &= ", [TopLevel] "
                GetSQL_Insert_FML_FormulaLine &= ", [SortingPosition] "
                GetSQL_Insert_FML_FormulaLine &= ", [MixHeading] "
                GetSQL_Insert_FML_FormulaLine &= ", [MixName] "
                GetSQL_Insert_FML_FormulaLine &= ", [ProductID] "
                GetSQL_Insert_FML_FormulaLine &= ", [Quantity] "
                GetSQL_Insert_FML_FormulaLine &= ", [UOMID] "
                GetSQL_Insert_FML_FormulaLine &= ", [Level] "
                GetSQL_Insert_FML_FormulaLine &= ", [OtherFormulaID] "
                GetSQL_Insert_FML_FormulaLine &= ", [IsPackaging] "
                GetSQL_Insert_FML_FormulaLine &= ", [IsPrePack] "
                GetSQL_Insert_FML_FormulaLine &= ", [ParentProductID] "
                GetSQL_Insert_FML_FormulaLine &= " ) "
                GetSQL_Insert_FML_FormulaLine &= " VALUES "
                GetSQL_Insert_FML_FormulaLine &= " ( "

                ' The values are concatenated as literals. MixName is the only member passed
                ' through the connector's Str2SQL; every other member is spliced in as its string
                ' form.
                GetSQL_Insert_FML_FormulaLine &= "  " & .FormulaID
                GetSQL_Insert_FML_FormulaLine &= ", " & .ParentID
                GetSQL_Insert_FML_FormulaLine &= ", " & .TopLevel
                GetSQL_Insert_FML_FormulaLine &= ", " & .SortingPosition
                GetSQL_Insert_FML_FormulaLine &= ", " & .MixHeading
                GetSQL_Insert_FML_FormulaLine &= ", " & typConnection.dbcConnector.Str2SQL(.MixName)
                GetSQL_Insert_FML_FormulaLine &= ", " & .ProductID
                GetSQL_Insert_FML_FormulaLine &= ", " & .Quantity
                GetSQL_Insert_FML_FormulaLine &= ", " & .UOMID
                GetSQL_Insert_FML_FormulaLine &= ", " & .Level
                GetSQL_Insert_FML_FormulaLine &= ", " & .OtherFormulaID
                GetSQL_Insert_FML_FormulaLine &= ", " & .IsPackaging
                GetSQL_Insert_FML_FormulaLine &= ", " & .IsPrePack
                GetSQL_Insert_FML_FormulaLine &= ", " & .ParentProductID

                GetSQL_Insert_FML_FormulaLine &= " ) "

            End With
        Catch ex As Exception
            GetSQL_Insert_FML_FormulaLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Update_FML_FormulaLine(typFML_FormulaLine As cls_FML_FormulaLine, typConnection As clsConnectionVars) As String

        ' The result has the same shape as the insert builder: SQL text on success, and a
        ' LogCriticalError call after an exception.
        GetSQL_Update_FML_FormulaLine = ""

        Try
            With typFML_FormulaLine
                GetSQL_Update_FML_FormulaLine = " UPDATE [FML_FormulaLine] "
                GetSQL_Update_FML_FormulaLine &= " SET "

                ' Every writable column is set again from the object, so fields the caller did not
                ' change are rewritten with whatever the object holds.
                GetSQL_Update_FML_FormulaLine &= "  [FormulaID] = " & .FormulaID
                GetSQL_Update_FML_FormulaLine &= ", [ParentID] = " & .ParentID
                GetSQL_Update_FML_FormulaLine &= ", [TopLevel] = " & .TopLevel
                GetSQL_Update_FML_FormulaLine &= ", [SortingPosition] = " & .SortingPosition
                GetSQL_Update_FML_FormulaLine &= ", [MixHeading] = " & .MixHeading
                GetSQL_Update_FML_FormulaLine &= ", [MixName] = " & typConnection.dbcConnector.Str2SQL(.MixName)
                GetSQL_Update_FML_FormulaLine &= ", [ProductID] = " & .ProductID
                GetSQL_Update_FML_FormulaLine &= ", [Quantity] = " & .Quantity
                GetSQL_Update_FML_FormulaLine &= ", [UOMID] = " & .UOMID
                GetSQL_Update_FML_FormulaLine &= ", [Level] = " & .Level
                GetSQL_Update_FML_FormulaLine &= ", [OtherFormulaID] = " & .OtherFormulaID
                GetSQL_Update_FML_FormulaLine &= ", [IsPackaging] = " & .IsPackaging
                GetSQL_Update_FML_FormulaLine &= ", [IsPrePack] = " & .IsPrePack
                GetSQL_Update_FML_FormulaLine &= ", [ParentProductID] = " & .ParentProductID

                ' Only the row whose ID matches the object's ID is changed. A line renumbered by
                ' GetFormulaLines carries a generated ID, not its database one, so updating it by
                ' this ID targets a different row.
                GetSQL_Update_FML_FormulaLine &= " WHERE "
                GetSQL_Update_FML_FormulaLine &= " [ID] "
                GetSQL_Update_FML_FormulaLine &= " = "
                GetSQL_Update_FML_FormulaLine &= .ID

            End With
        Catch ex As Exception
            GetSQL_Update_FML_FormulaLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_FML_FormulaLine(typFML_FormulaLine As cls_FML_FormulaLine, typConnection As clsConnectionVars) As String

        GetSQL_Delete_FML_FormulaLine = ""

        Try

            ' Removes the single row matching the object's ID. Child lines that point at it
            ' through ParentID are not touched by this statement.
            GetSQL_Delete_FML_FormulaLine = " DELETE [FML_FormulaLine] "
            GetSQL_Delete_FML_FormulaLine &= " WHERE "
            GetSQL_Delete_FML_FormulaLine &= " [ID] = " & typFML_FormulaLine.ID

        Catch ex As Exception
            GetSQL_Delete_FML_FormulaLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    Public Shared Function GetSQL_FML_FormulaLine(typConnection As clsConnectionVars, _
                Optional sCondition As String = "", Optional bIsAddedFormula As Boolean = False, _
                Optional bGetCountryOrigin As Boolean = False) As String

        ' sCondition is appended after the joins, so it must be a complete WHERE and/or ORDER BY
        ' clause. An empty condition selects every formula line in the table.
        GetSQL_FML_FormulaLine = ""

        Try
            GetSQL_FML_FormulaLine = " SELECT "
            GetSQL_FML_FormulaLine &= "  [FML_FormulaLine].[ID] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[FormulaID] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[ParentID] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[TopLevel] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[SortingPosition] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[MixHeading] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[MixName] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[ProductID] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[Quantity] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[UOMID] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[Level] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[OtherFormulaID] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[IsPackaging] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[IsPrePack] "
            GetSQL_FML_FormulaLine &= ", [FML_FormulaLine].[ParentProductID] "
            ' A constant column marks every row of this result as added or not.
            ' Populate_FML_FormulaLine turns it into _IsAddedFormula.
            If bIsAddedFormula Then
                GetSQL_FML_FormulaLine &= ", " & 1 & " AS IsAddedFormula"
            Else
                GetSQL_FML_FormulaLine &= ", " & 0 & " AS IsAddedFormula"
            End If
            GetSQL_FML_FormulaLine &= ", OtherFormula.Code AS OtherFormulaCode"
            GetSQL_FML_FormulaLine &= ", OtherFormula.Description AS OtherFormulaDesc"
            ' Lines with no linked formula get a version of 0 instead of NULL.
            GetSQL_FML_FormulaLine &= ", ISNULL(OtherFormula.Version,0) OtherFormulaVersion "

            GetSQL_FML_FormulaLine &= ", Product.Code AS ProductCode"
            GetSQL_FML_FormulaLine &= ", Product.LongDescription AS ProductDesc "
            GetSQL_FML_FormulaLine &= ", Product.NonInventoryItem "
            GetSQL_FML_FormulaLine &= ", Product.Wastage "

            GetSQL_FML_FormulaLine &= ", P_UOM.Code AS UOMCode "
            GetSQL_FML_FormulaLine &= ", P_UOM.Description AS UOMDescription "
            GetSQL_FML_FormulaLine &= ", P_DGClass.Description AS DGClassDesc "
            GetSQL_FML_FormulaLine &= ", Product.DGUNIDNumber AS UNIDNumber "
            GetSQL_FML_FormulaLine &= ", Product.DGEPGNumber AS EPGNumber "
            GetSQL_FML_FormulaLine &= ", P_PackGroup.Description AS PackGroupDesc "
            GetSQL_FML_FormulaLine &= ", Product.HazChem "
            GetSQL_FML_FormulaLine &= ", Product.SpecificGravity "
            GetSQL_FML_FormulaLine &= ", Product.NonInventoryItem AS NonInventory "
            GetSQL_FML_FormulaLine &= ", Product.SOH_UOMID "
            GetSQL_FML_FormulaLine &= ", Product.TraceabilityID "
            GetSQL_FML_FormulaLine &= ", Product.ShortDescription AS ProductShortDesc "
            GetSQL_FML_FormulaLine &= ", Product.Storage_UOMID "
            GetSQL_FML_FormulaLine &= ", Product.MakeItem "
            GetSQL_FML_FormulaLine &= ", Product.FormulaID AS DefaultFormulaID "
            ' The database ID is copied to OrigID here, so it survives when GetFormulaLines
            ' overwrites the ID column.
            GetSQL_FML_FormulaLine &= ", FML_FormulaLine.ID AS OrigID "
            ' A product whose group has no FlagField5, or a line with no product group, counts as
            ' not consumable (0).
            GetSQL_FML_FormulaLine &= ", ISNULL(P_ProdGroup.FlagField5,0) AS IsConsumable "
            ' This is a placeholder column, so the row has a FormulaCode cell for GetFormulaLines
            ' to write into.
            GetSQL_FML_FormulaLine &= ", '' AS FormulaCode "
            ' The cost is worked out per line by the database function for the current date, so
            ' reruns on other days can give different costs.
            GetSQL_FML_FormulaLine &= ", dbo.GetProductCost(FML_FormulaLine.ProductID, GetDate()) AS UnitCost "
            If bGetCountryOrigin Then
                ' Top-level lines and lines with no product get an empty country. Other lines look
                ' up the product's CountryOfOrigin property value, recorded against the active
                ' supplier with the lowest Ranking. TOP 1 picks one supplier when several share
                ' that lowest ranking.
                GetSQL_FML_FormulaLine &= ", CASE WHEN FML_FormulaLine.ProductID = 0 OR FML_FormulaLine.TopLevel = 1 THEN "
                GetSQL_FML_FormulaLine &= "     '' "
                GetSQL_FML_FormulaLine &= " ELSE "
                GetSQL_FML_FormulaLine &= "    ( SELECT [PropertyValueLine].[ValueText] "
                GetSQL_FML_FormulaLine &= "     FROM [QA_PropertyValueLine] AS [PropertyValueLine] "
                GetSQL_FML_FormulaLine &= "     INNER JOIN [QA_PropertyValue] [PropertyValue] "
                GetSQL_FML_FormulaLine &= "             ON [PropertyValuelINE].[PropertyValueID]  = [PropertyValue].[ID] "
                GetSQL_FML_FormulaLine &= "             AND [PropertyValue].[SupplierID] = (SELECT TOP 1 [SupplierID] "
                GetSQL_FML_FormulaLine &= "                                  FROM   [WMS_SupplierProduct]  "
                GetSQL_FML_FormulaLine &= "                                  WHERE  [ProductID] = [PropertyValue].[ProductID] "
                GetSQL_FML_FormulaLine &= "                                  AND    [Active]    = 1 "
                GetSQL_FML_FormulaLine &= "                                  AND    [Ranking]   = (SELECT MIN([Ranking]) "
                GetSQL_FML_FormulaLine &= "                                                        FROM   [WMS_SupplierProduct]  "
                GetSQL_FML_FormulaLine &= "                                                        WHERE  [ProductID] = [PropertyValue].[ProductID] "
                GetSQL_FML_FormulaLine &= "                                                        AND    [Active]    = 1)) "
                ' This uses the shared cached property ID. It must already have been set by
                ' GetFormulaLines' lookup, or the subquery matches a different master property.
                GetSQL_FML_FormulaLine &= "     WHERE [PropertyValueLine].[MasterPropertyID] = " & _lCountryOriginMasterID
                GetSQL_FML_FormulaLine &= "     AND   [PropertyValue].[ProductID] = [FML_FormulaLine].[ProductID]) "
                GetSQL_FML_FormulaLine &= " END AS CountryOfOrigin "
            Else
                GetSQL_FML_FormulaLine &= ", '' AS CountryOfOrigin "
            End If

            GetSQL_FML_FormulaLine &= " , ISNULL(OtherFormula.IsPrototypeFlag,0) AS IsPrototypeFlag "

            ' Every join is a LEFT JOIN, so each formula line is returned once even when its
            ' product, parameter or linked formula is missing. The unmatched columns come back
            ' NULL.
            GetSQL_FML_FormulaLine &= " FROM [FML_FormulaLine] "
            GetSQL_FML_FormulaLine &= " LEFT JOIN Product ON Product.ID = FML_FormulaLine.ProductID "
            GetSQL_FML_FormulaLine &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = FML_FormulaLine.UOMID "
            GetSQL_FML_FormulaLine &= " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            GetSQL_FML_FormulaLine &= " LEFT JOIN Param AS P_ProdGroup ON P_ProdGroup.ID = Product.ProductGroupID "
            GetSQL_FML_FormulaLine &= " LEFT JOIN Param AS P_PackGroup ON P_PackGroup.ID = Product.DGPackGroupID "
            GetSQL_FML_FormulaLine &= " LEFT JOIN FML_Formula  AS OtherFormula ON OtherFormula.ID = FML_FormulaLine.OtherFormulaID "

            GetSQL_FML_FormulaLine &= sCondition

        Catch ex As Exception
            GetSQL_FML_FormulaLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetFormulaLines(lFormulaID As Long, ByRef lMaxID As Long, bIsAddedFormula As Boolean, _
            bGetCountryOrigin As Boolean, typConnection As clsConnectionVars) As DataView
        ' On an exception, or if the data fetch reports an error, the caller gets an empty
        ' DataView.
        GetFormulaLines = New DataView
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim dstTemp As DataSet
            Dim htOldNewIDs As New Hashtable
            Dim lTempParentID As Long
            Dim iCount As Integer

            Dim clsFormula As New clsFormula
            Dim sCode As String = ""

            ' The country-of-origin property ID is fetched at most once per process, and only when
            ' a caller asks for country of origin. An empty result leaves the cache at zero, so a
            ' later call tries again. An error is reported, but the line query below still runs.
            If bGetCountryOrigin And _lCountryOriginMasterID = 0 Then
                'get the ID of the country of origin property
                sSQL = "SELECT [MasterProperties].[ID] "
                sSQL &= " FROM [QA_MasterProperties] [MasterProperties] "
                sSQL &= " WHERE [MasterProperties].[CategoryPID] = " & clsParamVar.GetID(typConnection, "QA_PROPERTY_CATEGORY_GROUP", 3, ManageParameters.ReturnTypes.NumField1, False)
                sSQL &= " AND [MasterProperties].[Property] = 'CountryOfOrigin' "
                dstTemp = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTemp)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        _lCountryOriginMasterID = dstTemp.Tables(0).Rows(0).Item("ID")
                    Case DBConnector.TrueFalseErrorType.True

                End Select
            End If

            ' The lines are ordered by SortingPosition. The renumbering loop below relies on this
            ' order putting each parent line before its children.
            sCondition = "WHERE FML_FormulaLine.FormulaID = " & lFormulaID
            sCondition &= " ORDER BY [SortingPosition] "
            sSQL = GetSQL_FML_FormulaLine(typConnection, sCondition, bIsAddedFormula, bGetCountryOrigin)

            'fill dataset
            dstTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only a fetch error stops here. An empty result continues and produces an empty view,
            ' and the loops below do nothing.
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
            ' The view is built over the same table that the loops below modify, so it shows the
            ' renumbered IDs and the filled-in FormulaCode.
            GetFormulaLines = New DataView(dstTemp.Tables(0))
            For iCount = 0 To dstTemp.Tables(0).Rows.Count - 1
                ' Lines of an added formula get fresh IDs following lMaxID, and ParentID is
                ' remapped through htOldNewIDs. For example, with lMaxID = 10 and rows (ID 5,
                ' parent 0) then (ID 7, parent 5): row one becomes ID 11 and 5 maps to 11; row two
                ' gets parent 11 and ID 12. lMaxID returns as 12, so the next added formula
                ' continues from there.
                If bIsAddedFormula Then
                    lMaxID += 1

                    lTempParentID = dstTemp.Tables(0).Rows(iCount).Item("ParentID")
                    ' A ParentID of 0 marks a top-level line and is left unchanged. Any other
                    ' parent must already be in htOldNewIDs from an earlier row.
                    If lTempParentID > 0 Then
                        dstTemp.Tables(0).Rows(iCount).Item("ParentID") = htOldNewIDs(lTempParentID)
                    End If
                    htOldNewIDs(dstTemp.Tables(0).Rows(iCount).Item("ID")) = lMaxID

                    dstTemp.Tables(0).Rows(iCount).Item("ID") = lMaxID
                End If
            Next

            ' For added formulas, whatever sCode holds after GetDetails is written into every
            ' row's FormulaCode.
            If bIsAddedFormula Then
                clsFormula.GetDetails(lFormulaID, sCode, "", "", "", 1, typConnection.chlHandler)
                For iCount = 0 To dstTemp.Tables(0).Rows.Count - 1
                    dstTemp.Tables(0).Rows(iCount).Item("FormulaCode") = sCode
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InitialisePartsDataview(typConnection As clsConnectionVars) As DataView
        ' If building the table fails, the caller gets an empty view with no columns.
        InitialisePartsDataview = New DataView
        Try
            Dim dstDataSet As New DataSet
            Dim dttTable As DataTable

            ' The table defines the columns of the parts grid, starting with no rows. Callers add
            ' rows whose values must match these column types.
            dttTable = New DataTable("Table")
            dttTable.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dttTable.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dttTable.Columns.Add(New DataColumn("TargetAmount", GetType(String)))
            dttTable.Columns.Add(New DataColumn("TargetUOMID", GetType(String)))
            dttTable.Columns.Add(New DataColumn("TUOMCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("TUOMDesc", GetType(String)))
            dttTable.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            dttTable.Columns.Add(New DataColumn("SpecificGravity", GetType(Double)))
            dttTable.Columns.Add(New DataColumn("MixName", GetType(String)))
            dttTable.Columns.Add(New DataColumn("MixID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("ProcessID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("Wastage", GetType(Decimal)))
            dttTable.Columns.Add(New DataColumn("FormulaCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("CountryOrig", GetType(String)))
            dttTable.Columns.Add(New DataColumn("UnitCost", GetType(Decimal)))
            dttTable.Columns.Add(New DataColumn("CostPerCase", GetType(Decimal)))
            dttTable.Columns.Add(New DataColumn("IsAddedFormula", GetType(Integer)))
            ' The view is created before the table joins the DataSet. The view shares the table,
            ' so later changes to it show through the view.
            InitialisePartsDataview = New DataView(dttTable)

            ' The table is placed in a DataSet so that gcmlFunction.SetDefault, which takes a
            ' DataSet, can be applied to it.
            dstDataSet.Tables.Add(dttTable)
            gcmlFunction.SetDefault(dstDataSet, "")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InitialiseDGDetailDataView(typConnection As clsConnectionVars) As DataView
        InitialiseDGDetailDataView = New DataView
        Try
            Dim dttTable As DataTable

            ' The columns repeat the dangerous-goods fields that GetSQL_FML_FormulaLine returns
            ' per product (class, UN number, pack group, EPG number and HazChem), plus the
            ' quantity and unit.
            dttTable = New DataTable("Table")
            dttTable.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("DGClassDesc", GetType(String)))
            dttTable.Columns.Add(New DataColumn("UNIDNumber", GetType(String)))
            dttTable.Columns.Add(New DataColumn("PackGroupDesc", GetType(String)))
            dttTable.Columns.Add(New DataColumn("EPGNumber", GetType(String)))
            dttTable.Columns.Add(New DataColumn("HazChem", GetType(String)))
            dttTable.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dttTable.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            ' Wastage is a String column here, unlike the Decimal column in the parts view, so
            ' values placed in it are held as text.
            dttTable.Columns.Add(New DataColumn("Wastage", GetType(String)))

            ' Unlike the parts view, this table is never put in a DataSet, and no defaults are
            ' applied to it.
            Return New DataView(dttTable)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


End Class
