''' <summary>
''' Keeps the rows that link containers to a manifest in step with the container tracking table, by
''' building SQL text and running it through the connection's connector. PopulatePrevContainers
''' loads the stored rows into the manifest's _PrevManifestContainers snapshot.
''' SaveManifestContainers deletes and reinserts every link row in one transaction, then calls the
''' private UpdateContainerTracking, which compares that snapshot with the current
''' ManifestContainers list to insert, update or delete tracking rows; only after both succeed is
''' the snapshot refreshed. The snapshot must therefore be loaded before a save for the comparison
''' to mean anything. Failures go to the connection's error handler instead of being thrown, and the
''' SQL builders return an EXEC LogCriticalError statement in place of their normal text.
''' </summary>
Public Class clsTMS_ManifestContainer

#Region "Classes"

    ''' <summary>
    ''' Copies row lRow of the dataset's first table into a new object; ID, ManifestID and
    ''' ContainerID are assigned straight from the row, while the three text columns pass through
    ''' ToString. When the dataset is empty or the connector reports an error, the new object is
    ''' returned with its defaults, so the result alone does not show whether data was found.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestContainer(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ManifestContainer
        Dim typTMS_ManifestContainer As New cls_TMS_ManifestContainer

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Empty dataset: nothing is read and the default object is returned.
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_ManifestContainer.ID = .Item("ID")
                        typTMS_ManifestContainer.ContainerNo = .Item("ContainerNo").ToString()
                        typTMS_ManifestContainer.SealNo = .Item("SealNo").ToString()
                        typTMS_ManifestContainer.ManifestID = .Item("ManifestID")
                        typTMS_ManifestContainer.DeHire = .Item("DeHire").ToString()
                        typTMS_ManifestContainer.ContainerID = .Item("ContainerID")

                    End With
                ' DatasetIsEmpty can itself report an error, which is fetched from the connector
                ' and sent to the handler.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ManifestContainer
    End Function
    ''' <summary>
    ''' Builds an unsaved link row from a consignment: the container number and ID come from the
    ''' consignment's container, and the seal number from the consignment itself. The container
    ''' lookup runs before the check below, so it also runs when the consignment has no container.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestContainer(ByVal lConsignmentID As Integer, ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestContainer
        Dim typTMS_ManifestContainer As New cls_TMS_ManifestContainer
        Try
            Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, True)
            Dim typContainer As cls_TMS_Container = clsTMS_Container.GetTMS_Container(typConsignment._ContainerID, typConnection)
            ' A consignment with _ContainerID 0 has no container, so the default object comes back
            ' and none of the fields below are set.
            If typConsignment._ContainerID <> 0 Then
                ' ID 0 marks a row not yet stored; the insert builder leaves ID out anyway.
                typTMS_ManifestContainer.ID = 0
                typTMS_ManifestContainer.ContainerNo = typContainer.ContainerNo
                typTMS_ManifestContainer.SealNo = typConsignment._SealNo
                typTMS_ManifestContainer.ManifestID = lManifestID
                typTMS_ManifestContainer.DeHire = ""
                typTMS_ManifestContainer.ContainerID = typContainer.ID
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ManifestContainer
    End Function
    ''' <summary>
    ''' Builds one INSERT with no ID column, so the database supplies the key. Text fields pass
    ''' through Str2SQL, while ManifestID and ContainerID are appended as plain numbers; for example
    ''' ManifestID 12 and ContainerID 7 end the VALUES list as "…, 12, …, 7 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestContainer(ByVal typTMS_ManifestContainer As cls_TMS_ManifestContainer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typTMS_ManifestContainer
                sSQL = " INSERT INTO [TMS_ManifestContainer] "
                sSQL &= " ( "
                sSQL &= "  [ContainerNo] "
                sSQL &= ", [SealNo] "
                sSQL &= ", [ManifestID] "
                sSQL &= ", [DeHire] "
                sSQL &= ", [ContainerID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.ContainerNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SealNo)
                sSQL &= ", " & .ManifestID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DeHire)
                sSQL &= ", " & .ContainerID

                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller still gets a statement, which logs the failing method's name
            ' when it is executed.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Rewrites all five data columns of the row whose ID matches. A row still holding ID 0, such
    ''' as one from the consignment overload, matches no row, so the update changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestContainer(ByVal typTMS_ManifestContainer As cls_TMS_ManifestContainer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typTMS_ManifestContainer
                sSQL = " UPDATE [TMS_ManifestContainer] "
                sSQL &= " SET "
                sSQL &= "  [ContainerNo] = " & typConnection.dbcConnector.Str2SQL(.ContainerNo)
                sSQL &= ", [SealNo] = " & typConnection.dbcConnector.Str2SQL(.SealNo)
                sSQL &= ", [ManifestID] = " & .ManifestID
                sSQL &= ", [DeHire] = " & typConnection.dbcConnector.Str2SQL(.DeHire)
                sSQL &= ", [ContainerID] = " & .ContainerID

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Removes every link row of the manifest, not a single container; SaveManifestContainers
    ''' depends on this for its delete-then-reinsert pattern.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestContainer(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [TMS_ManifestContainer] "
            sSQL &= " WHERE "
            sSQL &= " [ManifestID] = " & lManifestID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must start with a space and its
    ''' own WHERE or ORDER BY; an empty condition selects all rows. The column names match those
    ''' read by the dataset overload of Populate_TMS_ManifestContainer.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestContainer(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ContainerNo] "
            sSQL &= ", [SealNo] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [DeHire] "
            sSQL &= ", [ContainerID] "
            sSQL &= " FROM [TMS_ManifestContainer] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the link rows for one manifest. When the connector reports an error it is handled
    ''' and the dataset is still returned; only an exception gives Nothing.
    ''' </summary>
    Public Shared Function GetManifestContainers(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = GetSQL_TMS_ManifestContainer(" WHERE ManifestID = " & lManifestID, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         MsgBoxStyle.Critical)
                Case Else
                    ' Applied to both empty and non-empty results, so callers get the same
                    ' treatment either way.
                    gcmlFunction.SetDefault(dtsDataset, "")
            End Select
            Return dtsDataset
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds one batch: the delete for the whole manifest, then one insert for each container,
    ''' separated by CRLF, and runs it as a single transaction. Tracking is updated only after that
    ''' batch commits, and the snapshot only after tracking succeeds.
    ''' </summary>
    Public Shared Function SaveManifestContainers(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bReturn As Boolean
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_TMS_ManifestContainer(typManifest.ID, typConnection) & vbCrLf
            For ixC = 0 To typManifest.ManifestContainers.Count - 1
                ' Stamps the manifest's ID onto each container object before its insert is built.
                ' This is what links containers added while the manifest had no stored ID, and it
                ' changes the caller's objects.
                typManifest.ManifestContainers(ixC).ManifestID = typManifest.ID
                sSQL &= GetSQL_Insert_TMS_ManifestContainer(typManifest.ManifestContainers(ixC), typConnection) & vbCrLf
            Next
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' If this step fails, the link rows stay committed but the snapshot is not refreshed.
            ' The next save then compares against the older snapshot again.
            If bReturn Then bReturn = UpdateContainerTracking(typManifest, typConnection, True)
            If bReturn Then
                ' A new list is made so that later edits to ManifestContainers do not change the
                ' snapshot, although both lists hold the same container objects.
                typManifest._PrevManifestContainers = _
                    New List(Of cls_TMS_ManifestContainer) _
                                                      (typManifest.ManifestContainers)
            End If

            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                          ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works out the tracking changes by comparing previous and current container IDs. It builds
    ''' all of the SQL into one string and runs it as one transaction. SaveManifestContainers passes
    ''' True for bRunUpdateInCaseOfArrived.
    ''' </summary>
    Private Shared Function UpdateContainerTracking(ByVal typManifest As cls_TMS_Manifest, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal bRunUpdateInCaseOfArrived As Boolean = True) As Boolean
        Try
            Dim ixC As Integer
            Dim sSQL As String = ""
            Dim lPrevContainerIDs As New List(Of Long)
            Dim lCurrContainerIDs As New List(Of Long)
            sSQL = ""

            Dim lCurrStatusID As Long = 0
            ' Maps the manifest status to a container status: 0 gives Proposed, 1 gives InTransit,
            ' and 2 or 3 give Arrived. Any other value leaves lCurrStatusID at 0; status -1 is
            ' handled by the checks below.
            Select Case typManifest._StatusNumeric
                Case 0
                    lCurrStatusID = CLng(clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Proposed, _
                                                                           typConnection, _
                                                                           ManageParameters.ReturnTypes.ID))

                Case 1
                    lCurrStatusID = CLng(clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.InTransit, _
                                                                           typConnection, _
                                                                           ManageParameters.ReturnTypes.ID))
                Case 2, 3
                    lCurrStatusID = CLng(clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Arrived, _
                                                                           typConnection, _
                                                                           ManageParameters.ReturnTypes.ID))
                Case Else
            End Select


            ' Only positive container IDs are collected, so links without a container take no part
            ' in tracking.
            For ixC = 0 To typManifest._PrevManifestContainers.Count - 1
                If typManifest._PrevManifestContainers(ixC).ContainerID > 0 Then
                    lPrevContainerIDs.Add(typManifest._PrevManifestContainers(ixC).ContainerID)
                End If
            Next
            For ixC = 0 To typManifest.ManifestContainers.Count - 1
                If typManifest.ManifestContainers(ixC).ContainerID > 0 Then
                    With typManifest.ManifestContainers(ixC)
                        lCurrContainerIDs.Add(.ContainerID)
                        ' With status -1 no tracking rows are inserted or updated, and the loop
                        ' further down deletes every previous one.
                        If typManifest._StatusNumeric <> -1 Then
                            ' A container missing from the snapshot is new to this manifest and
                            ' gets a fresh tracking row; one already present has its existing row
                            ' updated instead.
                            If Not lPrevContainerIDs.Contains(.ContainerID) Then
                                Dim typTracking As cls_TMS_ContainerTracking = PopulateTrackingRecord(.ContainerID, typManifest, lCurrStatusID, typConnection)
                                sSQL &= clsTMS_ContainerTracking.GetSQL_Insert_TMS_ContainerTracking(typTracking, typConnection) & vbCrLf
                            Else


                                ' Looked up again for each container that was already on the
                                ' manifest.
                                Dim NonDelivStatusID As Long = typConnection.prmParameters.GetParamID("CONSIGN_OPER_STATUS", _
                                                                                              ManageParameters.SearchParam_Types.NumField1, _
                                                                                              eConsignOperStatus.NonDeliv, _
                                                                                              ManageParameters.SearchParam_SortByTypes.ID)


                                Dim typContainer As cls_TMS_Container = clsTMS_Container.GetTMS_Container(.ContainerID, typConnection)
                                Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(typContainer.ConsignmentID, typConnection, True)
                                ' On a manifest whose start and end depot are the same, carrying a
                                ' consignment in non-delivery status, the conditional update is
                                ' used. It leaves rows already marked Arrived or InTransit
                                ' unchanged. Every other case overwrites the status.
                                If (typManifest.ToDepotID = typManifest.FromDepotID AndAlso _
                                   bRunUpdateInCaseOfArrived AndAlso _
                                   typContainer.ConsignmentID <> 0 AndAlso _
                                   typConsignment.PhysicalStatusID = NonDelivStatusID) Then
                                    sSQL &= GetSQLUpdateContainerTrackingIfNotArrivedOrInTransit(lCurrStatusID, typManifest.ID, .ContainerID, typConnection)
                                Else
                                    sSQL &= GetSQLUpdateContainerTracking(lCurrStatusID, typManifest.ID, .ContainerID, typConnection)
                                End If


                            End If
                            ' When status is 1 and StatusID has changed since loading, this
                            ' container's tracking rows on other manifests are set to Departed.
                            ' For container 7 on manifest 12 the filter reads "WHERE ContainerID =
                            ' 7 AND ManifestID <> 12".
                            If typManifest._StatusNumeric = 1 And _
                                (typManifest._PrevStatusID <> typManifest.StatusID) Then
                                sSQL &= " UPDATE TMS_ContainerTracking SET StatusID = " & clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Departed, _
                                                                                                                     typConnection, _
                                                                                                                     ManageParameters.ReturnTypes.ID)
                                sSQL &= " WHERE ContainerID = " & .ContainerID
                                sSQL &= " AND ManifestID <> " & typManifest.ID & vbCrLf
                            End If
                        End If
                    End With
                End If
            Next
            ' A previous container absent from the current list loses its tracking row for this
            ' manifest. With status -1, every previous container loses its row.
            For ixC = 0 To lPrevContainerIDs.Count - 1

                If Not lCurrContainerIDs.Contains(lPrevContainerIDs(ixC)) Or typManifest._StatusNumeric = -1 Then
                    sSQL &= " DELETE FROM TMS_ContainerTracking WHERE ManifestID = " & typManifest.ID
                    sSQL &= " AND ContainerID = " & lPrevContainerIDs(ixC) & vbCrLf & vbCrLf

                    ' If the manifest was previously in status 1, GetSQL_SetLastContainerStatus is
                    ' also given the Arrived status ID for the removed container.
                    If typManifest._PrevStatusNumeric = 1 Then
                        Dim lArriveStatusID As Long = CLng(clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Arrived, _
                                                                                             typConnection, _
                                                                                             ManageParameters.ReturnTypes.ID))

                        sSQL &= clsTMS_ContainerTracking.GetSQL_SetLastContainerStatus(lPrevContainerIDs(ixC), lArriveStatusID, typConnection)
                    End If
                End If
            Next
            ' With no containers before or after, nothing is run and the result is True; for
            ' example, a manifest saved empty twice never reaches ExecTransaction.
            If lCurrContainerIDs.Count > 0 Or lPrevContainerIDs.Count > 0 Then
                Return typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, _
                 MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Fills a new tracking row for a container joining the manifest. On an exception the partly
    ''' filled row is still returned, after the error is handled.
    ''' </summary>
    Private Shared Function PopulateTrackingRecord(ByVal lContainerID As Long, _
                                                   ByVal typManifest As cls_TMS_Manifest, _
                                                   ByVal lStatusID As Long, _
                                                   ByVal typConnection As clsConnectionVars) As cls_TMS_ContainerTracking
        Dim typTracking As New cls_TMS_ContainerTracking
        Try
            Dim typContainer As cls_TMS_Container = clsTMS_Container.GetTMS_Container(lContainerID, typConnection)
            Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(typContainer.ConsignmentID, typConnection, True)
            Dim NonDelivStatusID As Long = typConnection.prmParameters.GetParamID("CONSIGN_OPER_STATUS", _
                                                                                ManageParameters.SearchParam_Types.NumField1, _
                                                                                eConsignOperStatus.NonDeliv, _
                                                                                ManageParameters.SearchParam_SortByTypes.ID)


            typTracking.ContainerID = lContainerID
            typTracking.StatusID = lStatusID

            ' On a same-depot manifest whose consignment is in non-delivery status, the row
            ' records the consignment's receiver and no DepotID. Every other case records the
            ' destination depot. A container with ConsignmentID 0 gets a consignment with ID 0 and
            ' so takes the depot branch.
            If (typConsignment.ID <> 0 AndAlso _
                typManifest.FromDepotID = typManifest.ToDepotID _
                AndAlso typConsignment.PhysicalStatusID = NonDelivStatusID) Then
                typTracking.SenderReceiverID = typConsignment.ReceiverID
            Else
                typTracking.DepotID = typManifest.ToDepotID
            End If


            typTracking.ManifestID = typManifest.ID
            ' Statuses 2 and 3 (arrived) use the actual finish time; every other status uses the
            ' estimated finish time.
            If typManifest._StatusNumeric = 2 Or typManifest._StatusNumeric = 3 Then
                typTracking.ArrivedDate = typManifest.ActFinishDateTime
            Else
                typTracking.ArrivedDate = typManifest.EstFinishDateTime
            End If
            typTracking.ConsignmentID = typContainer.ConsignmentID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return typTracking
    End Function
    ''' <summary>
    ''' Loads the stored link rows into the snapshot only. It also empties ManifestContainers, so
    ''' the current list must be filled again afterwards. MakeDefault runs on the dataset before any
    ''' row is read.
    ''' </summary>
    Public Shared Function PopulatePrevContainers(ByVal dtsDataset As DataSet, _
                                                  ByVal typManifest As cls_TMS_Manifest, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean
        Try
            typManifest.ManifestContainers.Clear()
            gcmlFunction.MakeDefault(dtsDataset, "")
            typManifest._PrevManifestContainers.Clear()
            For ixC = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' The overload taking a row index reads each row in turn; each object is added to
                ' the snapshot only.
                Dim typContainer As cls_TMS_ManifestContainer = Populate_TMS_ManifestContainer(dtsDataset, typConnection, ixC)
                typManifest._PrevManifestContainers.Add(typContainer)
            Next
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Deletes a single link row directly, without touching tracking rows or the manifest's
    ''' snapshot and list.
    ''' </summary>
    Public Shared Function RemoveContainerFromManifest(ByVal lContainerID As Long, _
                                                       ByVal lManifestID As Long, _
                                                       ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "DELETE FROM TMS_ManifestContainer WHERE ContainerID = " & lContainerID & " AND ManifestID = " & lManifestID
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds one tracking update for a manifest and container pair. DepotID and lSenderReceiverID
    ''' use -1 to mean leave the column alone, so those columns appear only when a real value is
    ''' passed. For example, status 4 with depot 3 on manifest 12, container 7 gives "SET StatusID =
    ''' 4 ,DepotID = 3 WHERE ManifestID = 12 AND ContainerID = 7". The statement ends with CRLF so
    ''' it can be chained into a batch.
    ''' </summary>
    Public Shared Function GetSQLUpdateContainerTracking(ByVal lContainerStatus As Long, _
                                                         ByVal lManifestID As Long, _
                                                         ByVal lContainerID As Long, _
                                                         ByVal typConnection As clsConnectionVars,
                                                         Optional ByVal DepotID As Long = -1,
                                                         Optional ByVal lSenderReceiverID As Long = -1) As String
        Dim sSQL As String = ""
        Try

            sSQL &= " UPDATE TMS_ContainerTracking SET StatusID = " & lContainerStatus
            If DepotID <> -1 Then
                sSQL &= " ,DepotID = " & DepotID
            End If

            If lSenderReceiverID <> -1 Then
                sSQL &= " ,SenderReceiverID = " & lSenderReceiverID
            End If
            sSQL &= " WHERE ManifestID = " & lManifestID
            sSQL &= " AND ContainerID = " & lContainerID & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Public overload by signature that runs a single update at once through ExecSQL, outside any
    ''' batch; it returns False when an exception occurs.
    ''' </summary>
    Public Shared Function UpdateContainerTracking(ByVal lContainerStatus As Long, _
                                                   ByVal lManifestID As Long, _
                                                   ByVal lContainerID As Long, _
                                                   ByVal typConnection As clsConnectionVars,
                                                   Optional ByVal DepotID As Long = -1,
                                                   Optional ByVal lSenderReceiverID As Long = -1) As Boolean
        Dim bReturn As Boolean = False
        Try
            bReturn = typConnection.dbcConnector.ExecSQL(GetSQLUpdateContainerTracking(lContainerStatus, lManifestID, lContainerID, typConnection, DepotID, lSenderReceiverID))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)

        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Wraps the plain update in an IF NOT EXISTS test. The update then runs only when the tracking
    ''' row for this manifest and container is neither Arrived nor InTransit. DepotID and
    ''' sender/receiver are not passed, so only StatusID can change.
    ''' </summary>
    Public Shared Function GetSQLUpdateContainerTrackingIfNotArrivedOrInTransit(ByVal lContainerStatus As Long, _
                                                         ByVal lManifestID As Long, _
                                                         ByVal lContainerID As Long, _
                                                         ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Both status IDs are looked up on every call and written into the SQL as literal
            ' values.
            Dim InTransitStatusID = clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.InTransit, _
                                                                                                             typConnection, _
                                                                                                             ManageParameters.ReturnTypes.ID)
            Dim ArrivedStatusID = clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Arrived, _
                                                                                                             typConnection, _
                                                                                                             ManageParameters.ReturnTypes.ID)

            sSQL = "IF Not Exists ("
            sSQL &= " SELECT "
            sSQL &= "   * "
            sSQL &= " FROM "
            sSQL &= "   TMS_ContainerTracking "
            sSQL &= " WHERE "
            sSQL &= "       ManifestID = " & lManifestID
            sSQL &= "   AND "
            sSQL &= "       ContainerID = " & lContainerID

            sSQL &= "   AND ("
            sSQL &= "           StatusID = " & ArrivedStatusID
            sSQL &= "       OR"
            sSQL &= "           StatusID = " & InTransitStatusID
            sSQL &= "       )"
            sSQL &= ")"

            sSQL &= "  BEGIN "

            ' The inner statement carries its own trailing CRLF, which is harmless inside the
            ' BEGIN … END block.
            sSQL &= " " & GetSQLUpdateContainerTracking(lContainerStatus, lManifestID, lContainerID, typConnection) & " "

            sSQL &= " END "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


#End Region
End Class
