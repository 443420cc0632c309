''' <summary>
''' Reads, caches, builds SQL for and writes formula wastage records in the FML_Wastage table. Reads
''' go through GetSQL_FML_Wastage, which joins formula line, Param and Product data and takes a
''' WHERE clause from the caller. GetFML_WastageLinesForFormula returns one formula's rows as a
''' DataView, and the cached variant keeps that view per formula ID in a shared dictionary until
''' ClearWastageCache drops it. Populate_FML_Wastage turns one view row into a cls_FML_Wastage
''' object for PopulateFormulaWastageRecords and GetFML_Wastage. Saving a whole formula deletes its
''' rows and then inserts each record from the formula's list, while Insert and Update handle single
''' records. Every method passes exceptions to the connection's error handler and returns whatever
''' value it holds at that point.
''' </summary>
Public Class clsFML_Wastage

    ''' <summary>
    ''' Shared by all callers in the process and keyed by formula ID. ClearWastageCache sets it to
    ''' Nothing, and the next cached request creates it again.
    ''' </summary>
    Private Shared dicWastageForFormula As Dictionary(Of Long, DataView) = New Dictionary(Of Long, DataView)

    ''' <summary>
    ''' The row goes into the view's underlying table, not through the view. An ID of -1 sets it
    ''' apart from rows read from the database. The packaging and pre-pack flags come from the
    ''' formula line, not from the wastage record.
    ''' </summary>
    Public Shared Sub CreateNewWastageDVRow(dtvWastage As DataView, typWastage As cls_FML_Wastage, typFormulaLine As cls_FML_FormulaLine, typConnection As clsConnectionVars)
        Try
            ' Rows.Add with no values adds a row of column defaults and returns it for the With
            ' block to fill. The row is already in the table, so if an assignment throws, the row
            ' stays there with only the items set before it.
            With dtvWastage.Table.Rows.Add
                .Item("ID") = -1
                .Item("FormulaID") = typWastage.FormulaID
                .Item("FormulaLineID") = typWastage.FormulaLineID
                .Item("FinishedProductID") = typWastage.FinishedProductID
                .Item("ProductID") = typWastage.ProductID
                .Item("IsPackaging") = typFormulaLine.IsPackaging
                .Item("IsPrePack") = typFormulaLine.IsPrePack
                .Item("Wastage") = typWastage.Wastage
                .Item("TargetAmount") = typWastage.TargetAmount
                .Item("DeclaredAmount") = typWastage.DeclaredAmount
                .Item("TargetUOMID") = typWastage.TargetUOMID
                ' MakeItem reflects whether the line points to another formula. For example,
                ' OtherFormulaID 12 passes True to BooleanToYesNo, and 0 passes False.
                .Item("MakeItem") = clsCommonFunctions.BooleanToYesNo(typFormulaLine.OtherFormulaID > 0, typConnection)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the same DataView instance to every caller for a given formula, so edits made
    ''' through it are seen by later callers until the cache is cleared.
    ''' </summary>
    Public Shared Function GetFML_WastageLinesForFormula_Cached(lFormulaID As Long, typConnection As clsConnectionVars) As DataView
        Try
            ' Needed because ClearWastageCache leaves the field as Nothing.
            If dicWastageForFormula Is Nothing Then
                dicWastageForFormula = New Dictionary(Of Long, DataView)
            End If

            If dicWastageForFormula.Keys.Contains(lFormulaID) Then
                Return (dicWastageForFormula(lFormulaID))
            End If

            ' On the first successful request for a formula, the records are read from the
            ' database and stored; later requests skip the database.
            Dim dtvWastage As DataView = GetFML_WastageLinesForFormula(lFormulaID, typConnection)
            ' Only usable results are stored. A failed read is not cached and is tried again on
            ' the next request.
            If dtvWastage IsNot Nothing AndAlso dtvWastage.Table IsNot Nothing Then
                dicWastageForFormula.Add(lFormulaID, dtvWastage)
            End If
            Return (dtvWastage)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Returns True even when there was nothing to clear. After this runs, cached requests rebuild
    ''' the dictionary and read from the database again.
    ''' </summary>
    Public Shared Function ClearWastageCache(typConnection As clsConnectionVars) As Boolean
        Try
            If Not dicWastageForFormula Is Nothing Then
                dicWastageForFormula.Clear()
                dicWastageForFormula = Nothing
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On a failed read, the connector's last error is reported and the Nothing or tableless result
    ''' is still returned to the caller.
    ''' </summary>
    Public Shared Function GetFML_WastageLinesForFormula(lFormulaID As Long, typConnection As clsConnectionVars) As DataView
        Dim dtvWastage As DataView = Nothing
        Try
            Dim sCondition As String = ""
            ' A formula ID of 42 gives " WHERE WASTE.FormulaID = 42", which is appended after the
            ' joins by GetSQL_FML_Wastage.
            sCondition = " WHERE WASTE.FormulaID = " & lFormulaID.ToString
            dtvWastage = typConnection.dbcConnector.GetDataView(GetSQL_FML_Wastage(typConnection, sCondition))
            If dtvWastage Is Nothing OrElse dtvWastage.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Constants.vbCritical)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try

        Return (dtvWastage)
    End Function

    ''' <summary>
    ''' Replaces all stored wastage for the formula with the formula's in-memory list. The delete
    ''' must run first, or the inserts would add to the rows already there. The method stops and
    ''' returns False at the first statement that fails.
    ''' </summary>
    Public Shared Function SaveFML_WastageLinesForFormula(typFormula As cls_FML_Formula, hstFormLinesNewIDs As Hashtable, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            '******************************************************************
            '* Clear All Lines from the Database
            '******************************************************************
            sSQL = GetSQL_Delete_FML_WastageForFormula(typFormula.ID, typConnection)
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                Return (False)
            End If

            '******************************************************************
            '* Save All Lines to the Database
            '******************************************************************
            For i As Integer = 0 To typFormula.FormulaWastage.Count - 1
                With typFormula.FormulaWastage(i)
                    ' The hashtable maps each record's current line ID to the ID it has after the
                    ' formula lines were saved. A key that is missing yields Nothing, which as a
                    ' numeric ID becomes 0 and so fails the check below. This also changes the
                    ' records in the formula's list itself.
                    .FormulaLineID = hstFormLinesNewIDs.Item(.FormulaLineID)
                    .FormulaID = typFormula.ID
                    ' All four IDs must be positive. A record that fails this check is skipped
                    ' without any report, and the loop goes on.
                    If .FormulaID > 0 And .FinishedProductID > 0 And .FormulaLineID > 0 And .ProductID > 0 Then
                        sSQL = GetSQL_Insert_FML_Wastage(typFormula.FormulaWastage(i), typConnection)
                        If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                            Return (False)
                        End If
                    End If
                End With
            Next

            Return (True)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try

        Return (False)
    End Function

    ''' <summary>
    ''' ISNULL gives 0 or an empty string for missing amounts, UOM text and flags. LEFT JOINs keep
    ''' wastage rows that have no matching line, UOM or product. sCondition is appended as given
    ''' after the joins, so it must supply its own WHERE keyword.
    ''' </summary>
    Public Shared Function GetSQL_FML_Wastage(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String

        sSQL = ""
        Try

            sSQL = " SELECT WASTE.[ID] "
            sSQL &= ",WASTE.[FormulaID] "
            sSQL &= ",WASTE.[FormulaLineID] "
            sSQL &= ",WASTE.[FinishedProductID] "
            sSQL &= ",WASTE.[ProductID] "
            sSQL &= ",ISNULL(WASTE.[Wastage],0) AS [Wastage] "
            sSQL &= ",ISNULL(WASTE.[TargetAmount],0) AS [TargetAmount] "
            sSQL &= ",ISNULL(WASTE.[DeclaredAmount],0) AS [DeclaredAmount] "
            sSQL &= ",WASTE.[TargetUOMID] "
            sSQL &= ",ISNULL(T_UOM.[Code],'') AS TUOMCode"
            sSQL &= ",ISNULL(T_UOM.[Description],'') AS TUOMDesc"
            sSQL &= ",ISNULL(LINE.IsPackaging,0) AS IsPackaging "
            sSQL &= ",ISNULL(LINE.IsPrePack,0) AS IsPrePack "
            sSQL &= ",ISNULL(PROD.MakeItem,0) AS MakeItem "
            sSQL &= " FROM [FML_Wastage] WASTE "
            ' The line must match on both formula and line ID, so a line ID that belongs to
            ' another formula joins nothing and IsPackaging and IsPrePack fall back to 0.
            sSQL &= " LEFT JOIN [FML_FormulaLine] LINE ON LINE.FormulaID = WASTE.FormulaID AND WASTE.[FormulaLineID] = LINE.ID  "
            sSQL &= " LEFT JOIN [Param] AS T_UOM ON T_UOM.ID = WASTE.[TargetUOMID] "
            sSQL &= " LEFT JOIN [Product] AS PROD ON PROD.ID = WASTE.[ProductID] "
            sSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (sSQL)
    End Function

    ''' <summary>
    ''' Fills a new record from row iRow of the view. If iRow is at or past the end of the view, or
    ''' the view is Nothing, the record is returned with default values.
    ''' </summary>
    Public Shared Function Populate_FML_Wastage(dtvWastage As DataView, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_FML_Wastage
        Dim typWastage As New cls_FML_Wastage
        Try
            If dtvWastage Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Constants.vbCritical)
            Else
                If dtvWastage.Count > iRow Then
                    With dtvWastage.Item(iRow)
                        typWastage.ID = .Item("ID")
                        typWastage.FormulaID = .Item("FormulaID")
                        typWastage.FormulaLineID = .Item("FormulaLineID")
                        typWastage.FinishedProductID = .Item("FinishedProductID")
                        typWastage.ProductID = .Item("ProductID")
                        typWastage.Wastage = .Item("Wastage")
                        typWastage.TargetAmount = .Item("TargetAmount")
                        ' Rows added in memory can hold DBNull here, and in that case
                        ' DeclaredAmount keeps its default.
                        If Not IsDBNull(.Item("DeclaredAmount")) Then typWastage.DeclaredAmount = .Item("DeclaredAmount")
                        ' TargetUOMID is not wrapped in ISNULL in the query, so it can be DBNull.
                        ' Its ToString is an empty string, and Val of that gives 0.
                        typWastage.TargetUOMID = Val(.Item("TargetUOMID").ToString)
                    End With
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (typWastage)
    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose ID matches the record. This uses ExecSQL rather than
    ''' the ExecTransaction used by the bulk save, and it reports the connector's last error when
    ''' the statement fails.
    ''' </summary>
    Public Shared Function UpdateFML_Wastage(typFML_Wastage As cls_FML_Wastage, typConnection As clsConnectionVars) As Boolean
        Dim bSucceed As Boolean = False
        Try
            Dim sSQL As String = ""
            '****************************************************
            ' Build Update SQL Command
            '****************************************************
            sSQL = GetSQL_Update_FML_Wastage(typFML_Wastage, typConnection)
            '****************************************************
            ' Execute Update SQL Command
            '****************************************************
            bSucceed = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSucceed Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Constants.vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (bSucceed)
    End Function

    ''' <summary>
    ''' Runs as a single ExecSQL statement, outside the delete-and-insert sequence of
    ''' SaveFML_WastageLinesForFormula.
    ''' </summary>
    Public Shared Function InsertFML_Wastage(typFML_Wastage As cls_FML_Wastage, typConnection As clsConnectionVars) As Boolean
        Dim bSucceed As Boolean = False
        Try
            Dim sSQL As String = ""
            '****************************************************
            ' Build Insert SQL Command
            '****************************************************
            sSQL = GetSQL_Insert_FML_Wastage(typFML_Wastage, typConnection)
            '****************************************************
            ' Execute Insert SQL Command
            '****************************************************
            bSucceed = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSucceed Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Constants.vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (bSucceed)
    End Function

    ''' <summary>
    ''' The ID column is left out of the insert list. Doubles are formatted with the invariant
    ''' culture, so 2.5 becomes "2.5" even in a locale that writes "2,5"; a comma there would split
    ''' the VALUES list into extra values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_Wastage(typFML_Wastage As cls_FML_Wastage, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_Wastage
                sSQL = " INSERT INTO [FML_Wastage] "
                sSQL &= " ( "
                sSQL &= "  [FormulaID] "
                sSQL &= ", [FormulaLineID] "
                sSQL &= ", [FinishedProductID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [Wastage] "
                sSQL &= ", [TargetAmount] "
                sSQL &= ", [DeclaredAmount] "
                sSQL &= ", [TargetUOMID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .FormulaID
                sSQL &= ", " & .FormulaLineID
                sSQL &= ", " & .FinishedProductID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & Convert.ToString(.Wastage, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.TargetAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.DeclaredAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TargetUOMID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (sSQL)
    End Function

    ''' <summary>
    ''' Uses the same invariant-culture formatting as the insert. The WHERE clause matches on the
    ''' record's ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_Wastage(typFML_Wastage As cls_FML_Wastage, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_Wastage
                sSQL = " UPDATE [FML_Wastage] "
                sSQL &= " SET "
                sSQL &= "  [FormulaID] = " & .FormulaID
                sSQL &= ", [FormulaLineID] = " & .FormulaLineID
                sSQL &= ", [FinishedProductID] = " & .FinishedProductID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [Wastage] = " & Convert.ToString(.Wastage, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TargetAmount] = " & Convert.ToString(.TargetAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [DeclaredAmount] = " & Convert.ToString(.DeclaredAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TargetUOMID] = " & .TargetUOMID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (sSQL)
    End Function

    ''' <summary>
    ''' Removes every wastage row of the formula. SaveFML_WastageLinesForFormula runs this first.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_WastageForFormula(lFormulaID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FML_Wastage] "
            sSQL &= " WHERE "
            sSQL &= " [FormulaID] = " & lFormulaID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (sSQL)
    End Function

    ''' <summary>
    ''' Reads straight from the database, not from the cache. New records are appended to the
    ''' formula's existing list, which is not cleared first, so calling this twice gives duplicate
    ''' entries.
    ''' </summary>
    Public Shared Sub PopulateFormulaWastageRecords(typFormula As cls_FML_Formula, typConnection As clsConnectionVars)
        Try
            Dim dtvWastage As DataView = GetFML_WastageLinesForFormula(typFormula.ID, typConnection)
            For i As Integer = 0 To dtvWastage.Count - 1
                typFormula.FormulaWastage.Add(Populate_FML_Wastage(dtvWastage, typConnection, i))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first matching row is used, because iRow defaults to 0. When no row matches, the
    ''' caller gets a new record with default values.
    ''' </summary>
    Public Shared Function GetFML_Wastage(lFormulaID As Long, lFinProductID As Long, lProductID As Long, typConnection As clsConnectionVars) As cls_FML_Wastage
        Dim typWastage As New cls_FML_Wastage
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            ' There is no leading space here, but the FROM clause in GetSQL_FML_Wastage ends with
            ' one, so the statement stays valid.
            sCondition = "WHERE WASTE.FormulaID = " & lFormulaID & " AND WASTE.ProductID = " & lProductID & " AND WASTE.FinishedProductID = " & lFinProductID
            sSQL = GetSQL_FML_Wastage(typConnection, sCondition)
            typWastage = Populate_FML_Wastage(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Constants.vbCritical)
        End Try
        Return (typWastage)
    End Function


End Class
