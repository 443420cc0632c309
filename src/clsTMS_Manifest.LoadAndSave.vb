' Loads manifest records from database result sets into cls_TMS_Manifest objects and writes them
' back inside database transactions. Reads run from a search clause through GetSQL_TMS_Manifest
' and GetDataSet into Populate_TMS_Manifest, which maps one row field by field, and then Populate*
' calls fill the related lookup objects. Update and insert run a header statement followed by a
' chain of child saves (containers, extra costs, fleet, driver, times, delivery runs), where each
' step runs only if every earlier step succeeded, and they commit or roll back only when they
' opened the transaction themselves. Route lines are turned into consecutive depot legs, from
' which sub-manifests are cloned off a parent. Caught exceptions are passed to
' typConnection.chlHandler.Err_Handler, after which the methods return Nothing, False or whatever
' they had built so far.
Imports System.Reflection
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports ICSharpCode.SharpZipLib.Zip.Compression

Partial Public Class clsTMS_Manifest

#Region "Populate"
    ''' <summary>
    ''' Builds a list with one manifest per row of the first table, using only each row's ID and
    ''' re-reading the full record through GetTMS_Manifest. Each entry therefore gets its header,
    ''' status and lookups from a fresh query rather than from the given row's columns. An empty
    ''' dataset returns Nothing rather than an empty list.
    ''' </summary>
    Public Shared Function Populate_TMS_Manifests(dstDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_TMS_Manifest)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Else
                    Dim lstTMS_Manifests As New List(Of cls_TMS_Manifest)
                    For Each drwFO As DataRow In dstDataset.Tables(0).Rows
                        Dim typTMS_Manifest = New cls_TMS_Manifest
                        ' GetTMS_Manifest returns Nothing when the ID no longer matches a row, and
                        ' that Nothing is still added to the list.
                        typTMS_Manifest = GetTMS_Manifest(drwFO("ID"), typConnection)
                        lstTMS_Manifests.Add(typTMS_Manifest)
                    Next 'drwFO
                    Return lstTMS_Manifests
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps one row, chosen by lRow (default 0, the first row of table 0), onto a new manifest.
    ''' Date columns and ExternalReference are checked for DBNull and keep the object's defaults
    ''' when null. Text columns go through ToString, so DBNull becomes an empty string, and the
    ''' remaining columns are assigned directly. If an exception occurs part way through, it is
    ''' caught and the partly filled object is still returned at the end.
    ''' </summary>
    Public Shared Function Populate_TMS_Manifest(dstDataset As DataSet,
                         typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_TMS_Manifest
        Dim typTMS_Manifest As New cls_TMS_Manifest
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Else
                    ' An lRow beyond the table's row count throws. The exception is caught, and a
                    ' blank manifest is returned instead of Nothing.
                    With dstDataset.Tables(0).Rows(lRow)
                        typTMS_Manifest.ID = .Item("ID")
                        typTMS_Manifest.ManifestNumber = .Item("ManifestNumber").ToString
                        If Not IsDBNull(.Item("DateEntered")) Then typTMS_Manifest.DateEntered = .Item("DateEntered")
                        typTMS_Manifest.DepartmentCodeID = .Item("DepartmentID")
                        typTMS_Manifest.FromDepotID = .Item("FromDepotID")
                        typTMS_Manifest.ToDepotID = .Item("ToDepotID")
                        typTMS_Manifest.StatusID = .Item("StatusID")
                        If Not IsDBNull(.Item("EstStartDateTime")) Then typTMS_Manifest.EstStartDateTime = .Item("EstStartDateTime")
                        If Not IsDBNull(.Item("EstFinishDateTime")) Then typTMS_Manifest.EstFinishDateTime = .Item("EstFinishDateTime")
                        If Not IsDBNull(.Item("ActStartDateTime")) Then typTMS_Manifest.ActStartDateTime = .Item("ActStartDateTime")
                        If Not IsDBNull(.Item("ActFinishDateTime")) Then typTMS_Manifest.ActFinishDateTime = .Item("ActFinishDateTime")
                        typTMS_Manifest.StartOdometer = .Item("StartOdometer")
                        typTMS_Manifest.FinishOdometer = .Item("FinishOdometer")
                        typTMS_Manifest.RouteCodeID = .Item("RouteCodeID")
                        typTMS_Manifest.VehicleTypeID = .Item("VehicleTypeID")
                        typTMS_Manifest.LoadTypeID = .Item("LoadTypeID")
                        typTMS_Manifest.LoadedBy = .Item("LoadedBy").ToString
                        typTMS_Manifest.SealNumber = .Item("SealNumber").ToString
                        typTMS_Manifest.DriverID = .Item("DriverID")
                        typTMS_Manifest.DebtorID = .Item("DebtorID")
                        typTMS_Manifest.FleetID = .Item("FleetID")
                        typTMS_Manifest.TruckID = .Item("TruckID")
                        typTMS_Manifest.SubcontractorID = .Item("SubcontractorID")
                        typTMS_Manifest.SubcontractorRegNo = .Item("SubcontractorRegNo").ToString
                        typTMS_Manifest.SubcontractorInvoiceRef = .Item("SubcontractorInvoiceRef").ToString
                        typTMS_Manifest.SubcontractorCost = .Item("SubcontractorCost")
                        typTMS_Manifest.CarrierID = .Item("CarrierID")
                        typTMS_Manifest.Vessel = .Item("Vessel").ToString
                        typTMS_Manifest.CarrierInvoiceRef = .Item("CarrierInvoiceRef").ToString
                        typTMS_Manifest.CarrierCost = .Item("CarrierCost")
                        typTMS_Manifest.Note = .Item("Note").ToString
                        typTMS_Manifest.ManifestKilometres = .Item("ManifestKilometres")
                        typTMS_Manifest.ManifestHours = .Item("ManifestHours")
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_Manifest.LastUpdated = .Item("LastUpdated")
                        typTMS_Manifest.FromLocationType = .Item("FromLocationType")
                        typTMS_Manifest.ToLocationType = .Item("ToLocationType")
                        ' Val on the text form turns DBNull or an empty string into 0, and it
                        ' keeps only a leading numeric part. For example, Val("") gives 0 and
                        ' Val("3") gives 3.
                        typTMS_Manifest.FinancialStatusID = Val(.Item("FinancialStatusID").ToString)
                        typTMS_Manifest.OverrideCarrierCost = .Item("OverrideCarrierCost")
                        typTMS_Manifest.OverrideSubCost = .Item("OverrideSubCost")
                        typTMS_Manifest.CarrierInvoiceID = .Item("CarrierInvoiceID")
                        typTMS_Manifest.IsParent = .Item("IsParent")
                        typTMS_Manifest.ParentID = .Item("ParentID")
                        typTMS_Manifest.DeliveryRunID = .Item("DeliveryRunID")
                        typTMS_Manifest.BulkSlipPrintNeededFlag = .Item("BulkSlipPrintNeededFlag")
                        typTMS_Manifest.ChargedHours = .Item("ChargedHours")

                        typTMS_Manifest.EnteredByID = .Item("EnteredByID")
                        typTMS_Manifest.UpdatedByID = .Item("UpdatedByID")
                        typTMS_Manifest.IsDriverToldStartTime = .Item("IsDriverToldStartTime")
                        typTMS_Manifest.PrintedFlag = .Item("PrintedFlag")
                        typTMS_Manifest.PrintCount = .Item("PrintCount")
                        typTMS_Manifest.LabelsVerifiedFlag = .Item("LabelsVerifiedFlag")
                        typTMS_Manifest.SentToCarrierFlag = .Item("SentToCarrierFlag")
                        If Not IsDBNull(.Item("ExternalReference")) Then
                            typTMS_Manifest.ExternalReference = .Item("ExternalReference")
                        End If
                        typTMS_Manifest.TotalRevenue = .Item("TotalRevenue")
                        ' Keeps a snapshot of the status as loaded. This line must stay after
                        ' StatusID has been assigned above, or the snapshot would hold the default
                        ' instead.
                        typTMS_Manifest._PrevStatusID = typTMS_Manifest.StatusID
                        If Not IsDBNull(.Item("DateCreated")) Then typTMS_Manifest.DateCreated = .Item("DateCreated")
                        typTMS_Manifest.ExportedToFleetManager = .Item("ExportedToFleetManager")
                    End With
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Manifest
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the string overload. For example, ID 42 gives
    ''' the clause " WHERE [ID] = 42". The result is Nothing when no row matches.
    ''' </summary>
    Public Shared Function GetTMS_Manifest(lManifestID As Long, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_TMS_Manifest

        Dim typTMS_Manifest As New cls_TMS_Manifest

        Try
            typTMS_Manifest = GetTMS_Manifest(" WHERE [ID] = " & lManifestID, typConnection, bHeaderOnly)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Manifest
    End Function

    ''' <summary>
    ''' The caller's clause is passed to GetSQL_TMS_Manifest, and only the first row of the result
    ''' is mapped, even if the clause matches several rows. The method returns Nothing for an empty
    ''' result, a dataset error or a caught exception.
    ''' </summary>
    Public Shared Function GetTMS_Manifest(sSearchClause As String, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_TMS_Manifest
        Dim typTMS_Manifest As New cls_TMS_Manifest

        Try
            Dim sSQL As String = ""
            Dim dstDataset As DataSet
            sSQL = GetSQL_TMS_Manifest(sSearchClause, typConnection)
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case Else
                    ' Populate_TMS_Manifest is called without lRow, so it reads row 0.
                    typTMS_Manifest = Populate_TMS_Manifest(dstDataset, typConnection)

                    ' The status is filled even for a header-only read. Everything below is
                    ' skipped when bHeaderOnly is True.
                    PopulateStatus(typTMS_Manifest, typConnection)

                    If bHeaderOnly = False Then
                        PopulateDriver(typTMS_Manifest, typConnection)
                        PopulateTruck(typTMS_Manifest, typConnection)
                        PopulateFromDepot(typTMS_Manifest, typConnection)
                        PopulateToDepot(typTMS_Manifest, typConnection)
                        PopulateLoadType(typTMS_Manifest, typConnection)
                        PopulateVehicleType(typTMS_Manifest, typConnection)
                    End If

                    Return typTMS_Manifest
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                 excError, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Checks for a manifest number, passing the number through Str2SQL before concatenating it
    ''' into the query. Any matching row gives True. Dataset errors and exceptions are reported and
    ''' also give False, so False does not tell "absent" apart from "lookup failed".
    ''' </summary>
    Public Shared Function GetTMS_ManifestExists(ByVal sManifestNo As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Try
            sSQL = "SELECT ID FROM TMS_Manifest WHERE ManifestNumber = " & typConnection.dbcConnector.Str2SQL(sManifestNo)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
                    Return True
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetTMS_ManifestExists = False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' For each depot leg of the parent's route that differs from the parent's own From/To pair,
    ''' this clones the parent, retargets the clone at that leg, zeroes SubcontractorCost and clears
    ''' ManifestExtraCosts. Nothing is saved here. For example, route depots A,B,C with parent A→C
    ''' give legs A→B and B→C, both different from A→C, so two clones are returned. With parent A→B,
    ''' only the B→C clone is returned.
    ''' </summary>
    Public Shared Function GetSubmanifestFromParent(typManifest As cls_TMS_Manifest,
                                                    typConnection As clsConnectionVars) As List(Of cls_TMS_Manifest)
        Dim lstSubmanifest As New List(Of cls_TMS_Manifest)
        Try
            Dim lstManifestCreate As New List(Of cls_TMS_Manifest)
            Dim typSubManifest As cls_TMS_Manifest

            'subloading needs to be developed further - splitting for now

            For Each typManifestDepot As cls_ManifestDepot In GetManifestDepot(typManifest.RouteCodeID, typConnection)
                With typManifestDepot
                    If typManifestDepot.FromDepotID <> typManifest.FromDepotID OrElse
                            typManifestDepot.ToDepotID <> typManifest.ToDepotID Then
                        typSubManifest = typManifest.Clone
                        typSubManifest.FromDepotID = typManifestDepot.FromDepotID
                        typSubManifest.ToDepotID = typManifestDepot.ToDepotID
                        typSubManifest.SubcontractorCost = 0
                        typSubManifest.ManifestExtraCosts.Clear()
                        lstManifestCreate.Add(typSubManifest)
                    End If
                End With
            Next
            ' The list is handed over only after the loop completes. An exception during the loop
            ' therefore leaves the result as the empty list created at the start.
            lstSubmanifest = lstManifestCreate

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return lstSubmanifest
    End Function

    ''' <summary>
    ''' Pairs each depot route line with the next one in the view's order, so N depot lines give N-1
    ''' legs. For example, depots 5,8,9 give legs 5→8 and 8→9. A route with no lines, or with only
    ''' one depot line, returns an empty list.
    ''' </summary>
    Public Shared Function GetManifestDepot(lRouteCodeID As Long, typConnection As clsConnectionVars) As List(Of cls_ManifestDepot)
        Dim lstManifestDepot = New List(Of cls_ManifestDepot)
        Try
            Dim lstReturnDepot As New List(Of cls_ManifestDepot)
            Dim typManifestDepot As cls_ManifestDepot

            Dim lstRouteLines = clsRouteLine.GetDataViewRouteLines(lRouteCodeID, typConnection)
            ' This count is taken before the depot filter is applied, so it checks for any route
            ' lines at all rather than depot lines.
            If lstRouteLines.Count < 1 Then Return lstManifestDepot

            Dim sFilter As String = ""
            sFilter = " RefType = " & Localisation.RouteLineRefType.DEPOT
            With lstRouteLines
                ' The filter is set on the DataView itself, so Count and the Item indices below
                ' refer only to depot rows.
                .RowFilter = sFilter

                Dim lFromDepotID As Long
                Dim lToDepotID As Long
                For iRouteLine As Integer = 0 To .Count - 1
                    ' ReferenceID is read as text through Val, so a null reference becomes depot
                    ' 0.
                    lFromDepotID = Val(.Item(iRouteLine)("ReferenceID").ToString)
                    ' The last depot row has no successor, so the loop stops here instead of
                    ' reading past the end of the view.
                    If iRouteLine + 1 >= .Count Then Exit For
                    lToDepotID = Val(.Item(iRouteLine + 1)("ReferenceID").ToString)
                    typManifestDepot = New cls_ManifestDepot
                    typManifestDepot.FromDepotID = lFromDepotID
                    typManifestDepot.ToDepotID = lToDepotID
                    lstReturnDepot.Add(typManifestDepot)
                Next
            End With
            lstManifestDepot = lstReturnDepot
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return lstManifestDepot
    End Function

    ''' <summary>
    ''' Updates only the manifest header, with no child saves, passing False for the flag that
    ''' UpdateTMS_Manifest passes as bDoNotUpdateStatus. When IsInTransaction is False, the method
    ''' begins, commits or rolls back its own transaction. When it is True, the caller owns the
    ''' transaction and this method only executes the statement.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestHeaderOnly(typTMS_Manifest As cls_TMS_Manifest, typConnection As clsConnectionVars, Optional IsInTransaction As Boolean = False) As Boolean

        Dim bolReturn = False
        Try
            Dim sSQL As String = ""

            If IsInTransaction = False Then typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_Manifest(typTMS_Manifest, typConnection, False)

            bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A commit is attempted only after a successful statement in the method's own
            ' transaction. A failed commit sets bolReturn to False, so it leads into the rollback
            ' and error report below.
            If bolReturn And (IsInTransaction = False) Then bolReturn = typConnection.dbcConnector.CommitTransaction()

            If bolReturn = False Then
                If IsInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after being reported, so a later caller
                ' does not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' Performs the full save of an existing manifest: the header, then containers, extra costs,
    ''' document delivery dates, possible sub-manifest cancellation, optional fleet, driver, times
    ''' and delivery runs. Each step runs only while bolReturn is still True, so the first failure
    ''' skips the rest. If the method cannot begin its own transaction, it returns False at once.
    ''' </summary>
    Public Shared Function UpdateTMS_Manifest(typTMS_Manifest As cls_TMS_Manifest, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False, Optional bDoNotUpdateStatus As Boolean = False, Optional bUpdateFleet As Boolean = False, Optional bFromServer As Boolean = False) As Boolean

        Dim bolReturn = False
        Try
            Dim sSQL As String = ""

            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction() = False Then
                    UpdateTMS_Manifest = False
                    Exit Function
                End If
            End If

            sSQL = GetSQL_Update_TMS_Manifest(typTMS_Manifest, typConnection, bDoNotUpdateStatus)

            bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bolReturn Then
                bolReturn = clsTMS_ManifestContainer.SaveManifestContainers(typTMS_Manifest, typConnection)
            End If

            If bolReturn Then
                bolReturn = clsTMS_ManifestExtraCost.SaveManifestExtraCosts(typTMS_Manifest, typConnection)
            End If

            If bolReturn Then
                bolReturn = clsTMS_Manifest.UpdateDocumentDeliveryDates(typTMS_Manifest, typConnection, True, bFromServer)
            End If

            If bolReturn Then
                ' When StatusID equals the value clsParamVar.GetID returns for the MANIFEST_STATUS
                ' parameter (NumField1), the sub-manifests whose parent is this manifest are
                ' cancelled.
                If typTMS_Manifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ManageParameters.ReturnTypes.NumField1, False) Then
                    bolReturn = clsTMS_Manifest.CancelSubManifestByParentManifestID(typTMS_Manifest.ID, typConnection, True)
                End If
            End If

            ' The fleet is saved on update only when the caller asks for it. InsertTMS_Manifest
            ' always saves the fleet.
            If bUpdateFleet Then
                If bolReturn Then
                    bolReturn = clsTMS_ManifestFleet.SaveManifestFleet(typTMS_Manifest, typConnection)
                End If
            End If

            If bolReturn Then
                bolReturn = clsTMS_ManifestDriver.SaveManifestDriver(typTMS_Manifest, typConnection)
            End If

            If bolReturn Then
                bolReturn = clsTMS_ManifestTimes.SaveManifestTimes(typTMS_Manifest, typConnection)
            End If

            If bolReturn Then
                bolReturn = clsTMS_ManifestDeliveryRun.SaveDeliveryRuns(typTMS_Manifest, typConnection)
            End If

            ' When the caller owns the transaction, nothing is committed or rolled back here.
            ' Failure is signalled only through the False return, and the caller must roll back.
            If bWithinTxn = False Then
                If bolReturn Then bolReturn = typConnection.dbcConnector.CommitTransaction()
                If bolReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch excError As Exception

            ' On an exception, only a transaction this method began is rolled back.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' Inserts a new manifest and its children in the same order as the update, but it always saves
    ''' the fleet and has no delivery-date or cancellation step. With bUseAutoNo, the manifest
    ''' number is written last by a separate statement, once the row and its ID exist. The
    ''' transaction handling follows the same bWithinTxn rule as UpdateTMS_Manifest.
    ''' </summary>
    Public Shared Function InsertTMS_Manifest(typTMS_Manifest As cls_TMS_Manifest, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False, Optional bUseAutoNo As Boolean = True) As Boolean
        Dim bolReturn = False

        Try
            Dim sSQL As String = ""
            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction() = False Then
                    Return False
                End If
            End If

            sSQL = GetSQL_Insert_TMS_Manifest(typTMS_Manifest, typConnection, bUseAutoNo)
            Dim savestatus = typConnection.dbcConnector.ExecTransaction(sSQL)

            If savestatus = True Then
                'we need this for containers before we save the containers
                typTMS_Manifest.ID = typConnection.dbcConnector.Identity()
                savestatus = clsTMS_ManifestContainer.SaveManifestContainers(typTMS_Manifest, typConnection)
            End If

            If savestatus = True Then
                savestatus = clsTMS_ManifestExtraCost.SaveManifestExtraCosts(typTMS_Manifest, typConnection)
            End If

            If savestatus = True Then
                savestatus = clsTMS_ManifestFleet.SaveManifestFleet(typTMS_Manifest, typConnection)
            End If

            If savestatus = True Then
                savestatus = clsTMS_ManifestDriver.SaveManifestDriver(typTMS_Manifest, typConnection)
            End If

            If savestatus = True Then
                savestatus = clsTMS_ManifestTimes.SaveManifestTimes(typTMS_Manifest, typConnection)
            End If

            If savestatus = True Then
                savestatus = clsTMS_ManifestDeliveryRun.SaveDeliveryRuns(typTMS_Manifest, typConnection)
            End If

            If savestatus And bUseAutoNo Then
                ' The number is computed inside the database by the subquery from
                ' GetSQL_ManifestNo and held in an Nvarchar(20) variable. For ID 57, the batch
                ' ends with "UPDATE TMS_Manifest SET ManifestNumber = @ManifestNo WHERE ID = 57".
                ' The ManifestNumber on the in-memory object is not changed by this.
                sSQL = "DECLARE @ManifestNo AS Nvarchar(20) "
                sSQL &= " SET @ManifestNo = (" & GetSQL_ManifestNo(typTMS_Manifest, typConnection) & ")"
                sSQL &= " UPDATE TMS_Manifest SET ManifestNumber = @ManifestNo WHERE ID = " & typTMS_Manifest.ID
                savestatus = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bWithinTxn = False Then
                If savestatus = True Then savestatus = typConnection.dbcConnector.CommitTransaction()
                If savestatus = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            ' The result reflects the commit outcome when this method owns the transaction, and
            ' the last step's outcome otherwise.
            bolReturn = savestatus
        Catch excError As Exception
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' Assigns one consignment to a manifest by building a single SQL batch: a last-updated
    ''' statement for the manifest, followed by the assignment SQL. With bUseExternalTxn True, the
    ''' batch runs in the caller's open transaction. Otherwise,
    ''' clsCommonFunctions.CompleteTransaction executes it. If the built SQL is empty, the method
    ''' returns False.
    ''' </summary>
    Public Shared Function SetConsignmentToManifest(iOrderPosition As Integer, lTrackingID As Long, lManifestID As Long, lManifestFleetID As Long, eManifestType As e_ManifestType, typTrackingParams As clsTrackingParams, typConnection As clsConnectionVars, Optional bUseExternalTxn As Boolean = False, Optional lLocalManifestCalculationMethodID As Long = 0, Optional bAddToDeliveryRuns As Boolean = False, Optional bPreventAddToNonSchedRuns As Boolean = False) As Boolean
        Dim bResult = False

        Try
            Dim sSQL As String = ""
            Dim lTrackingIDs As New List(Of Long)

            sSQL &= GetSQLManifest_SetLastUpdated(lManifestID, typConnection, 0)

            ' GetSQL_SetConsignmentToManifest takes a list of tracking IDs, so the single ID is
            ' wrapped in a one-item list.
            lTrackingIDs.Add(lTrackingID)

            sSQL &= GetSQL_SetConsignmentToManifest(iOrderPosition,
                                                    lTrackingIDs,
                                                    lManifestID,
                                                    lManifestFleetID,
                                                    eManifestType,
                                                    typTrackingParams,
                                                    typConnection,
                                                    lLocalManifestCalculationMethodID,
                                                    bAddToDeliveryRuns,
                                                    bPreventAddToNonSchedRuns,
                                                    "")

            ' The last-updated statement is prepended above, so this check fails only if both
            ' builders return empty strings.
            If sSQL <> "" Then
                If bUseExternalTxn = True Then
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                Else
                    bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                End If
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
