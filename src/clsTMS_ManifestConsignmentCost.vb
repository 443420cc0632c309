''' <summary>
''' Maps rows of the TMS_ManifestConsignmentCost table to cls_TMS_ManifestConsignmentCost objects
''' and builds the SELECT, INSERT, UPDATE and DELETE text that the save and load methods run through
''' typConnection.dbcConnector. Errors are reported through typConnection.chlHandler.Err_Handler and
''' not thrown, so callers see a False result, an empty string, a default object or a partial list.
''' The save methods open and close their own transaction unless the caller passes IsInTransaction,
''' in which case the caller must begin, commit and roll back. ProcessDataAnalysis first syncs added
''' and removed entries, then splits each manifest's subcontractor cost over its consignments by
''' charge weight. It then splits each consignment's revenue over its manifests by share of leg
''' cost, and writes the totals back to TMS_Consignment, TMS_ManifestConsignmentCost and
''' TMS_Manifest.
''' </summary>
Public Class clsTMS_ManifestConsignmentCost

    ''' <summary>
    ''' Loads one object from a DataSet by handing the row at iRow to the DataRow overload. When
    ''' DatasetIsEmpty returns 0 the row is mapped, and when it returns -1 the connector's stored
    ''' error is reported. Any other value, or a caught exception, returns a new default object, so
    ''' the caller cannot tell a failure from the result alone.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestConsignmentCost(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_ManifestConsignmentCost

        Dim typTMS_ManifestConsignmentCost As New cls_TMS_ManifestConsignmentCost

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0
                    ' iRow defaults to 0, the first row; an index past the last row throws and is
                    ' reported by the Catch below.
                    typTMS_ManifestConsignmentCost = Populate_TMS_ManifestConsignmentCost(dtsDataset.Tables(0).Rows(iRow), typConnection)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ManifestConsignmentCost

    End Function

    ''' <summary>
    ''' Copies the six columns that GetSQL_TMS_ManifestConsignmentCost selects onto a new object.
    ''' Those columns are read without a presence or null check, so a row lacking one throws part
    ''' way through. In that case the fields already assigned stay set on the returned object.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestConsignmentCost(ByVal dtsDataRow As DataRow, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestConsignmentCost

        Dim typTMS_ManifestConsignmentCost As New cls_TMS_ManifestConsignmentCost

        Try
            With dtsDataRow
                typTMS_ManifestConsignmentCost.ID = .Item("ID")
                typTMS_ManifestConsignmentCost.ManifestID = .Item("ManifestID")
                typTMS_ManifestConsignmentCost.ConsignmentID = .Item("ConsignmentID")
                typTMS_ManifestConsignmentCost.Cost = .Item("Cost")
                typTMS_ManifestConsignmentCost.Override = .Item("Override")
                typTMS_ManifestConsignmentCost.ManifestRevenue = .Item("ManifestRevenue")
                'DateUpdated
                If dtsDataRow.Table.Columns.Contains("DateUpdated") AndAlso Not IsDBNull(.Item("DateUpdated")) Then
                    ' DateUpdated is optional because the SELECT built in this class does not
                    ' include it, so objects loaded through GetTMS_ManifestConsignmentCost(s) keep
                    ' the default DateUpdated.
                    typTMS_ManifestConsignmentCost.DateUpdated = CDate(.Item("DateUpdated"))
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ManifestConsignmentCost

    End Function

    ''' <summary>
    ''' Saves every column of the object by its ID and returns True only when the statement, and the
    ''' commit if this call owns the transaction, both succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestConsignmentCost(ByVal typTMS_ManifestConsignmentCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As clsConnectionVars, Optional ByVal IsInTransaction As Boolean = False) As Boolean

        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' With IsInTransaction True the statement joins the caller's open transaction and this
            ' call never commits or rolls back.
            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_ManifestConsignmentCost(typTMS_ManifestConsignmentCost, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit result replaces blnReturn, so a failed commit falls into the rollback and
            ' report branch below.
            If blnReturn And Not IsInTransaction Then blnReturn = typConnection.dbcConnector.CommitTransaction()


            If Not blnReturn Then
                ' Only a transaction begun here is rolled back; inside a caller's transaction the
                ' caller sees False and decides.
                If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Inserts the object and, on success, writes the new identity back into its ID. After that,
    ''' InsertUpdateTMS_ManifestConsignmentCosts and ProcessDataAnalysis treat the object as
    ''' existing and update it instead of inserting it again.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestConsignmentCost(ByVal typTMS_ManifestConsignmentCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As clsConnectionVars, Optional ByVal IsInTransaction As Boolean = False) As Boolean

        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_TMS_ManifestConsignmentCost(typTMS_ManifestConsignmentCost, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn Then
                ' Identity is read straight after the insert, before the commit, on the same
                ' connector, so it refers to this row.
                typTMS_ManifestConsignmentCost.ID = typConnection.dbcConnector.Identity()
            End If

            If blnReturn And Not IsInTransaction Then blnReturn = typConnection.dbcConnector.CommitTransaction()

            If Not blnReturn Then
                If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clearing the stored error keeps this failure from being reported again by the
                ' next caller that reads GetErrorException.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Rows with ID &gt; 0 are updated and the rest inserted, all in one transaction. The loop
    ''' stops at the first failed statement, so any failure decides rollback.
    ''' </summary>
    Public Shared Function InsertUpdateTMS_ManifestConsignmentCosts(ByVal lstTMS_ManifestConsignmentCosts As List(Of cls_TMS_ManifestConsignmentCost), ByVal typConnection As clsConnectionVars, Optional ByVal IsInTransaction As Boolean = False) As Boolean

        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' An empty list counts as success, and no transaction is opened.
            If lstTMS_ManifestConsignmentCosts.Count = 0 Then
                Return True
            End If

            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            For Each typTMS_ManifestConsignmentCost In lstTMS_ManifestConsignmentCosts

                ' ID above 0 means a saved row; 0 or a negative ID is inserted.
                If typTMS_ManifestConsignmentCost.ID > 0 Then
                    sSQL = GetSQL_Update_TMS_ManifestConsignmentCost(typTMS_ManifestConsignmentCost, typConnection)
                    blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                Else
                    sSQL = GetSQL_Insert_TMS_ManifestConsignmentCost(typTMS_ManifestConsignmentCost, typConnection)
                    blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If blnReturn Then
                        ' If a later row fails and the transaction is rolled back, objects
                        ' inserted earlier in the loop keep the identity values assigned here.
                        typTMS_ManifestConsignmentCost.ID = typConnection.dbcConnector.Identity()
                    End If

                End If

                If Not blnReturn Then Exit For

            Next

            If blnReturn And Not IsInTransaction Then blnReturn = typConnection.dbcConnector.CommitTransaction()

            If Not blnReturn Then
                If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Only the object's ID is used to pick the row; the same own-or-caller transaction rules as
    ''' the insert apply.
    ''' </summary>
    Public Shared Function DeleteTMS_ManifestConsignmentCost(ByVal typTMS_ManifestConsignmentCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As clsConnectionVars, Optional ByVal IsInTransaction As Boolean = False) As Boolean

        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Delete_TMS_ManifestConsignmentCost(typTMS_ManifestConsignmentCost, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn And Not IsInTransaction Then blnReturn = typConnection.dbcConnector.CommitTransaction()

            If Not blnReturn Then
                If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Builds the INSERT text without an ID column, so the database supplies the ID that
    ''' InsertTMS_ManifestConsignmentCost later reads back through Identity. DateUpdated is set by
    ''' the server's GetDate() and not by the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestConsignmentCost(ByVal typTMS_ManifestConsignmentCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As clsConnectionVars) As String

        Dim strReturn As String = ""

        Try
            With typTMS_ManifestConsignmentCost
                strReturn = " INSERT INTO [TMS_ManifestConsignmentCost] "
                strReturn &= " ( "
                strReturn &= "  [ManifestID] "
                strReturn &= ", [ConsignmentID] "
                strReturn &= ", [Cost] "
                strReturn &= ", [Override] "
                strReturn &= ", [ManifestRevenue] "
                strReturn &= ", [DateUpdated] "
                strReturn &= " ) "
                strReturn &= " VALUES "
                strReturn &= " ( "
                strReturn &= "  " & .ManifestID
                strReturn &= ", " & .ConsignmentID
                ' Invariant culture keeps the decimal point a dot, so 12.5 is written as 12.5 and
                ' not as 12,5, which the VALUES list would read as two values.
                strReturn &= ", " & .Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Override is written as it is held; ProcessDataAnalysis only treats the values 0
                ' and 1 specially.
                strReturn &= ", " & .Override
                strReturn &= ", " & .ManifestRevenue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn &= ", GetDate() "
                strReturn &= " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Rewrites every data column of the row whose ID matches the object, and stamps DateUpdated
    ''' with the server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestConsignmentCost(ByVal typTMS_ManifestConsignmentCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As clsConnectionVars) As String

        Dim strReturn As String = ""

        Try
            With typTMS_ManifestConsignmentCost
                strReturn = " UPDATE [TMS_ManifestConsignmentCost] "
                strReturn &= " SET "
                strReturn &= "  [ManifestID] = " & .ManifestID
                strReturn &= ", [ConsignmentID] = " & .ConsignmentID
                strReturn &= ", [Cost] = " & .Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn &= ", [Override] = " & .Override
                strReturn &= ", [ManifestRevenue] = " & .ManifestRevenue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn &= ", [DateUpdated] = GetDate() "
                strReturn &= " WHERE "
                strReturn &= " [ID] "
                strReturn &= " = "
                strReturn &= .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row whose ID matches the object.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestConsignmentCost(ByVal typTMS_ManifestConsignmentCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As clsConnectionVars) As String

        Dim strReturn As String = ""

        Try
            strReturn = " DELETE [TMS_ManifestConsignmentCost] "
            strReturn &= " WHERE "
            strReturn &= " [ID] = " & typTMS_ManifestConsignmentCost.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Builds the SELECT used by every load method here. sCondition is appended straight after the
    ''' FROM clause, so it must carry its own leading space and keyword, for example " WHERE [ID] =
    ''' 5". DateUpdated is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestConsignmentCost(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strReturn As String = ""

        Try
            strReturn = " SELECT "
            strReturn &= "  [ID] "
            strReturn &= ", [ManifestID] "
            strReturn &= ", [ConsignmentID] "
            strReturn &= ", [Cost] "
            strReturn &= ", [Override] "
            strReturn &= ", [ManifestRevenue] "
            strReturn &= " FROM [TMS_ManifestConsignmentCost] "
            strReturn &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strReturn

    End Function

    Public Shared Function GetTMS_ManifestConsignmentCost(ByVal lTMS_ManifestConsignmentCostID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestConsignmentCost

        Dim typReturn As New cls_TMS_ManifestConsignmentCost

        Try
            ' An ID of 5 gives the clause " WHERE [ID] = 5", which the string overload appends to
            ' the SELECT.
            typReturn = GetTMS_ManifestConsignmentCost(" WHERE [ID] = " & lTMS_ManifestConsignmentCostID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped; any further matching rows are ignored.
    ''' </summary>
    Public Shared Function GetTMS_ManifestConsignmentCost(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestConsignmentCost

        Dim typReturn As New cls_TMS_ManifestConsignmentCost

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_ManifestConsignmentCost(typConnection, sSearchClause)
            typReturn = Populate_TMS_ManifestConsignmentCost(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Returns one object per result row, in the order the query returns them. An exception,
    ''' including a DataSet with no tables, stops the loop and returns the objects built so far.
    ''' </summary>
    Public Shared Function GetTMS_ManifestConsignmentCosts(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ManifestConsignmentCost)

        Dim lstReturn As New List(Of cls_TMS_ManifestConsignmentCost)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_ManifestConsignmentCost(typConnection, sSearchClause)
            Dim dtsList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            For Each rowItem As DataRow In dtsList.Tables(0).Rows
                Dim typItem As cls_TMS_ManifestConsignmentCost = Populate_TMS_ManifestConsignmentCost(rowItem, typConnection)
                lstReturn.Add(typItem)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn

    End Function

    ''' <summary>
    ''' Runs the full cost and revenue apportionment over the manifests returned by
    ''' clsTMS_Manifest.GetDataAnalysisManifests. The same entry objects are shared between
    ''' dicManifestConsignments and dicConsignmentTotals, so values set in one pass are read in the
    ''' next, and the passes must run in this order. Returns the grouped entries as a DataView, or
    ''' Nothing when it stops early or when the last stage throws.
    ''' </summary>
    Public Shared Function ProcessDataAnalysis(typConnection As clsConnectionVars) As DataView

        Dim dicConsignmentTotals As New Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost))

        'Update missing ConsignmentTotal values
        Dim sSQL As String = "SELECT TOP 1 TMS_Consignment.ID FROM TMS_Consignment "
        sSQL &= " INNER JOIN Debtor ON Debtor.ID = TMS_Consignment.DebtorID"
        sSQL &= " INNER JOIN TMS_ConsignmentLine on TMS_ConsignmentLine.ConsignmentID = TMS_Consignment.ID "
        sSQL &= " WHERE TMS_Consignment.TotalCostWeight IS NULL "
        sSQL &= " AND TMS_Consignment.LastUpdated > DATEADD(MONTH, -12, GetDate()) "
        sSQL &= " AND TMS_Consignment.PhysicalStatusID <> " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -1, ManageParameters.ReturnTypes.NumField1, False)
        ' Finds any consignment updated in the last 12 months, with a debtor and at least one
        ' line, whose TotalCostWeight is still NULL and whose PhysicalStatusID differs from the
        ' CONSIGN_OPER_STATUS parameter value.
        Dim dtsUpdate As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsUpdate)
            ' A result of 0 means such a consignment exists, so a message is shown and nothing is
            ' written. A result of -1 is reported, but processing still goes on.
            Case 0
                typConnection.chlHandler.MLMsg_Handler("clsDataAnalysisTask_1", MsgBoxStyle.Exclamation)
                Return Nothing
            Case -1
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End Select

        ' Keys are manifest IDs, and each list holds that manifest's consignment entries. The code
        ' below acts on the _Status values "ADDED" and "REMOVED".
        Dim dicManifestConsignments As Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost)) = clsTMS_Manifest.GetDataAnalysisManifests(False, typConnection, Date.MinValue)
        For Each lManifestID As Long In dicManifestConsignments.Keys

            For Each typManifestConsignmentCost As cls_TMS_ManifestConsignmentCost In dicManifestConsignments(lManifestID)

                ' Added entries are saved at once in their own transaction. Because the insert
                ' fills in the ID, the final stage updates these entries instead of inserting them
                ' a second time.
                If typManifestConsignmentCost._Status = "ADDED" Then
                    typManifestConsignmentCost._Valid = typManifestConsignmentCost.ManifestID
                    typManifestConsignmentCost._Status = "EXISTS"
                    InsertTMS_ManifestConsignmentCost(typManifestConsignmentCost, typConnection)
                End If

                ' Removed entries are deleted and skipped, so they never reach
                ' dicConsignmentTotals or any total.
                If typManifestConsignmentCost._Status = "REMOVED" Then
                    DeleteTMS_ManifestConsignmentCost(typManifestConsignmentCost, typConnection)
                    Continue For
                End If

                ' Groups the same object references by consignment, so a consignment carried on
                ' two manifests has two entries in its list.
                If Not dicConsignmentTotals.ContainsKey(typManifestConsignmentCost.ConsignmentID) Then
                    dicConsignmentTotals.Add(typManifestConsignmentCost.ConsignmentID, New List(Of cls_TMS_ManifestConsignmentCost))
                End If

                dicConsignmentTotals(typManifestConsignmentCost.ConsignmentID).Add(typManifestConsignmentCost)

            Next

            ' Removal happens after the inner For Each because changing a list while enumerating
            ' it throws.
            dicManifestConsignments(lManifestID).RemoveAll(Function(x) x._Status = "REMOVED")

        Next


        ' First pass per manifest: adjusts partial consignments, then sums the charge weight of
        ' weighted entries, the revenue of all entries and the fixed cost of override entries.
        For Each lManifestID As Long In dicManifestConsignments.Keys
            Dim lstManifestConsignmentCosts As List(Of cls_TMS_ManifestConsignmentCost) = dicManifestConsignments(lManifestID)
            Dim decTotalRevenueWeight As Double = 0D
            Dim decTotalRevenue As Double = 0D
            Dim decConsignmentCostsNotWeighted As Double = 0D
            'initialise consignment revenues and weights
            For Each typManifestConsignmentCost As cls_TMS_ManifestConsignmentCost In lstManifestConsignmentCosts

                ' When only some items are on this manifest, revenue is scaled to the items' share
                ' before the weight is replaced. For example, a charge weight of 200 with revenue
                ' 1000 and items weighing 50 gives revenue 50 / 200 * 1000 = 250, and the charge
                ' weight becomes 50.
                If typManifestConsignmentCost._AllItemsManifested = DBConnector.YesNoType.No AndAlso typManifestConsignmentCost._ItemsChargeWeight > 0D Then
                    typManifestConsignmentCost._ConsignmentRevenue = Convert.ToDouble(typManifestConsignmentCost._ItemsChargeWeight) / typManifestConsignmentCost._ConsignmentChargeWeight * typManifestConsignmentCost._ConsignmentRevenue
                    typManifestConsignmentCost._ConsignmentChargeWeight = typManifestConsignmentCost._ItemsChargeWeight
                End If

                ' Override 0 entries share out the cost by weight, and Override 1 entries keep a
                ' fixed Cost that is taken off the pool first. An entry with any other Override
                ' value adds only to the revenue total.
                If typManifestConsignmentCost.Override = 0 Then
                    decTotalRevenueWeight += typManifestConsignmentCost._ConsignmentChargeWeight
                End If
                decTotalRevenue += typManifestConsignmentCost._ConsignmentRevenue
                If typManifestConsignmentCost.Override = 1 Then
                    decConsignmentCostsNotWeighted += typManifestConsignmentCost.Cost
                End If

            Next

            'Update weight percentage and cost
            For Each typManifestConsignmentCost As cls_TMS_ManifestConsignmentCost In lstManifestConsignmentCosts

                'For weighted consignment, subtract decConsignmentCostsNotWeighted from the manifest total cost
                'subtracting the non-weighted consignment legs from the total cost
                'Then calculate the weighted cost by multiplying the manifest total revenue and %

                If typManifestConsignmentCost.Override = 1 Then
                    'If Cost is part of manifest total, then do not weight cost, leave value as is
                    typManifestConsignmentCost._ConsignmentLegCost = typManifestConsignmentCost.Cost
                    Continue For
                End If

                ' Entries with zero weight, or manifests with no weighted entries, are skipped and
                ' keep whatever _ConsignmentLegCost they already hold. For example, weights 30 and
                ' 70 with a _SubcontractorCost of 1000 and fixed costs of 100 give 900 * 30% = 270
                ' and 900 * 70% = 630.
                If typManifestConsignmentCost._ConsignmentChargeWeight > 0D And decTotalRevenueWeight > 0D Then

                    Dim decWeighting As Double = typManifestConsignmentCost._ConsignmentChargeWeight / decTotalRevenueWeight * 100
                    typManifestConsignmentCost._ApportionPercent = decWeighting

                    typManifestConsignmentCost._ConsignmentLegCost = (typManifestConsignmentCost._SubcontractorCost - decConsignmentCostsNotWeighted) * typManifestConsignmentCost._ApportionPercent / 100
                    typManifestConsignmentCost._ManifestTotalConsignmentRevenue = decTotalRevenue

                End If

            Next

        Next

        ' Second pass per consignment: sums leg costs across all its manifests, shares the
        ' consignment revenue in proportion to them, and then writes the sum to
        ' TMS_Consignment.TotalCost.
        For Each lConsignmentID As Long In dicConsignmentTotals.Keys

            Dim decTotalConsignmentCost As Double = 0D
            For Each typConsignmentTotal As cls_TMS_ManifestConsignmentCost In dicConsignmentTotals(lConsignmentID)
                decTotalConsignmentCost += typConsignmentTotal._ConsignmentLegCost
            Next

            For Each typConsignmentTotal As cls_TMS_ManifestConsignmentCost In dicConsignmentTotals(lConsignmentID)
                'allocate revenue to manifest
                'Note the sum at the consignment level should be 100 %
                If typConsignmentTotal._ConsignmentLegCost > 0D And decTotalConsignmentCost > 0D Then
                    ' For example, leg costs of 270 on one manifest and 90 on another give a total
                    ' of 360, so the shares are 75% and 25%. With _ConsignmentRevenue 400, the
                    ' first entry gets 300 added to the ManifestRevenue it already holds, not
                    ' written in its place.
                    typConsignmentTotal._ManifestApportionPercent = typConsignmentTotal._ConsignmentLegCost / decTotalConsignmentCost * 100
                    typConsignmentTotal.ManifestRevenue += typConsignmentTotal._ManifestApportionPercent * typConsignmentTotal._ConsignmentRevenue / 100
                End If

            Next

            'Update Consignment TotalCost
            typConnection.dbcConnector.ExecSQL("UPDATE TMS_Consignment SET TotalCost = " & decTotalConsignmentCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE ID = " & lConsignmentID)

        Next

        ' Only this last stage is caught. Any exception here is reported and returns Nothing.
        ' Earlier inserts, deletes and TotalCost updates have already run in their own
        ' transactions and stay applied.
        Try

            'Update TMS_Manifest Total Revenue
            For Each lManifestID As Long In dicManifestConsignments.Keys

                Dim decTotalManifestRevenue As Decimal = 0D

                'Update Manifest TotalRevenue
                'Insert ManifestConsignmentCost Values
                For Each typManifestConsignmentCost As cls_TMS_ManifestConsignmentCost In dicManifestConsignments(lManifestID)
                    ' For Override 1 entries the leg cost was set equal to Cost, so this leaves
                    ' them unchanged, and they are not saved below.
                    typManifestConsignmentCost.Cost = typManifestConsignmentCost._ConsignmentLegCost
                    'Update values of ManifestConsignmentCost 
                    If typManifestConsignmentCost.ID > 0 And typManifestConsignmentCost.Override = 0 Then
                        ' Each save runs in its own transaction, so a failure is reported and the
                        ' loop goes on with the next entry.
                        UpdateTMS_ManifestConsignmentCost(typManifestConsignmentCost, typConnection)
                    End If
                    'Insert missing values of ManifestConsignmentCost 
                    If typManifestConsignmentCost.ID = 0 And typManifestConsignmentCost.Override = 0 Then
                        ' Entries with ID 0 are ones neither loaded from the table nor inserted in
                        ' the ADDED step above.
                        InsertTMS_ManifestConsignmentCost(typManifestConsignmentCost, typConnection)
                    End If

                    ' Override entries still add their ManifestRevenue to the manifest total even
                    ' though they are not saved here.
                    decTotalManifestRevenue += typManifestConsignmentCost.ManifestRevenue

                Next

                ' Stores the summed revenue and the server time on the manifest row.
                sSQL = "UPDATE TMS_Manifest SET TotalRevenue = " & decTotalManifestRevenue.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", TotalRevenueUpdated = GetDate() WHERE ID = " & lManifestID
                typConnection.dbcConnector.ExecSQL(sSQL)

            Next

            ' Built from the consignment grouping, which never holds removed entries.
            Return cls_TMS_ManifestConsignmentCost.ToDataView(dicConsignmentTotals)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function

    Public Shared Function ImportManifestConsignmentCosts()


    End Function

End Class
