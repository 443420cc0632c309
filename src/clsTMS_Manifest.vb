' Builds SQL text for the TMS_Manifest table: the UPDATE, INSERT, DELETE and SELECT statements,
' built from a cls_TMS_Manifest object and the connection's formatting helpers. It also builds
' WHERE-clause fragments that select tracking and consignment rows for line-haul, pickup and
' offsite-pickup manifests. None of the methods run SQL; each returns a string for the caller to
' execute. Strings and dates go through the connector's Str2SQL and Date2SQL, numbers through
' CStr, and Boolean flags through CInt. When an exception occurs, most builders return an EXEC
' LogCriticalError call naming the method and report the error through the connection's handler.
' The filter fragments expect the outer query to alias the tracking table as TRK and the
' consignment table as C.
Imports AdvancedTextBox
Imports ManageParameters
Imports ICS.Modules
Imports System.Data.SqlClient
Imports XmlDatabaseInterface
Imports ClientSpecificInterface
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS.Functions
Imports System.Reflection
Imports ICS_Enums

Partial Public Class clsTMS_Manifest
    Implements iGetDetails

#Region "Private Variables"
    Private Shared _typManifestDefaults As clsDefaultValueVar
    Private Shared _typConsignmentDefaults As clsDefaultValueVar
#End Region

#Region "Public Events"
    Public Event ProcessingComplete As System.EventHandler
#End Region

    ''' <summary>
    ''' Rewrites every listed column of the one row whose ID equals the object's ID, taking values
    ''' from the object. LastUpdated and UpdatedByID are the exceptions: they come from the server
    ''' clock and the current user. FinancialStatusID, LabelsVerifiedFlag, DateCreated and
    ''' DepartmentID are never touched here, so they keep whatever the INSERT or other statements
    ''' wrote.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Manifest(ByVal typTMS_Manifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotUpdateStatus As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            With typTMS_Manifest


                ' Every assignment after the first starts with its own comma, so an optional
                ' clause such as StatusID can be dropped without leaving a stray separator.
                sSQL = " UPDATE [TMS_Manifest] "
                sSQL &= " SET "
                sSQL &= "  [ManifestNumber] = " & typConnection.dbcConnector.Str2SQL(.ManifestNumber)
                sSQL &= ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSQL &= ", [FromDepotID] = " & CStr(.FromDepotID)
                sSQL &= ", [ToDepotID] = " & CStr(.ToDepotID)
                ' Passing bDoNotUpdateStatus = True leaves StatusID out entirely, so the row keeps
                ' its stored status even if the object's StatusID is stale.
                If Not bDoNotUpdateStatus Then
                    sSQL &= ", [StatusID] = " & CStr(.StatusID)
                End If
                sSQL &= ", [EstStartDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstStartDateTime)
                sSQL &= ", [EstFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstFinishDateTime)
                sSQL &= ", [ActStartDateTime] = " & typConnection.dbcConnector.Date2SQL(.ActStartDateTime)
                sSQL &= ", [ActFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(.ActFinishDateTime)
                sSQL &= ", [StartOdometer] = " & CStr(.StartOdometer)
                sSQL &= ", [FinishOdometer] = " & CStr(.FinishOdometer)
                sSQL &= ", [RouteCodeID] = " & CStr(.RouteCodeID)
                sSQL &= ", [VehicleTypeID] = " & CStr(.VehicleTypeID)
                sSQL &= ", [LoadTypeID] = " & CStr(.LoadTypeID)
                sSQL &= ", [LoadedBy] = " & typConnection.dbcConnector.Str2SQL(.LoadedBy)
                sSQL &= ", [SealNumber] = " & typConnection.dbcConnector.Str2SQL(.SealNumber)
                sSQL &= ", [DriverID] = " & CStr(.DriverID)
                sSQL &= ", [DebtorID] = " & CStr(.DebtorID)
                sSQL &= ", [FleetID] = " & CStr(.FleetID)
                sSQL &= ", [TruckID] = " & CStr(.TruckID)
                sSQL &= ", [SubcontractorID] = " & CStr(.SubcontractorID)
                sSQL &= ", [SubcontractorRegNo] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorRegNo)
                sSQL &= ", [SubcontractorInvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorInvoiceRef)
                sSQL &= ", [SubcontractorCost] = " & CStr(.SubcontractorCost)
                sSQL &= ", [CarrierID] = " & CStr(.CarrierID)
                sSQL &= ", [Vessel] = " & typConnection.dbcConnector.Str2SQL(.Vessel)
                sSQL &= ", [CarrierInvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.CarrierInvoiceRef)
                sSQL &= ", [CarrierCost] = " & CStr(.CarrierCost)
                sSQL &= ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                sSQL &= ", [ManifestKilometres] = " & CStr(.ManifestKilometres)
                sSQL &= ", [ManifestHours] = " & CStr(.ManifestHours)
                ' The timestamp is taken from the database server with GetDate(), not from the
                ' client clock or the object.
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [FromLocationType] = " & CStr(.FromLocationType)
                sSQL &= ", [ToLocationType] = " & CStr(.ToLocationType)
                ' CInt on a VB Boolean gives -1 for True and 0 for False, so every flag column in
                ' this statement receives -1 or 0.
                sSQL &= ", [OverrideCarrierCost] = " & CStr(CInt(.OverrideCarrierCost))
                sSQL &= ", [OverrideSubCost] = " & CStr(CInt(.OverrideSubCost))
                sSQL &= ", [TotalCosts] = " & CStr(.TotalCosts)
                sSQL &= ", [IsParent] = " & CStr(CInt(.IsParent))
                sSQL &= ", [ParentID] = " & CStr(.ParentID)
                sSQL &= ", [DeliveryRunID] = " & CStr(.DeliveryRunID)
                sSQL &= ", [BulkSlipPrintNeededFlag] = " & CStr(CInt(.BulkSlipPrintNeededFlag))
                sSQL &= ", [ChargedHours] = " & CStr(.ChargedHours)
                ' EnteredByID is copied back from the object, so the object must carry the value
                ' loaded from the row or the original author is overwritten.
                sSQL &= ", [EnteredByID] = " & CStr(.EnteredByID)
                ' The editor is always the handler's current UserID, whatever the object holds in
                ' UpdatedByID.
                sSQL &= ", [UpdatedByID] = " & CStr(typConnection.chlHandler.UserID)
                sSQL &= ", [IsDriverToldStartTime] = " & CStr(CInt(.IsDriverToldStartTime))
                sSQL &= ", [PrintedFlag] = " & CStr(CInt(.PrintedFlag))
                sSQL &= ", [PrintCount] =  " & CStr(.PrintCount)
                sSQL &= ", [SentToCarrierFlag] = " & CStr(CInt(.SentToCarrierFlag))
                sSQL &= ", [ExternalReference] = " & typConnection.dbcConnector.Str2SQL(.ExternalReference)
                sSQL &= ", [TotalRevenue] = " & CStr(.TotalRevenue)
                sSQL &= ", [TotalRevenueUpdated] = " & typConnection.dbcConnector.Date2SQL(.TotalRevenueUpdated)
                sSQL &= ", [ExportedToFleetManager] = " & CStr(CInt(.ExportedToFleetManager))
                ' The filter matches only the row with this ID; if no row has it, the statement
                ' changes nothing and raises no error.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)

            End With

        Catch ex As Exception
            ' On failure the caller gets a logging call instead of an UPDATE, so executing the
            ' returned text records the error rather than changing data.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Insert_TMS_Manifest(ByVal typTMS_Manifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars, Optional ByVal bUseAutoNo As Boolean = True) As String
        Dim sSQL As String = ""

        Try
            With typTMS_Manifest

                ' The variable is declared as VARCHAR(50), so a ManifestNumber longer than that is
                ' cut down when assigned.
                sSQL = " DECLARE @ManifestNo AS VARCHAR(50) "
                If bUseAutoNo Then
                    sSQL &= " SET @ManifestNo = ''"
                Else
                    sSQL &= " SET @ManifestNo = " & typConnection.dbcConnector.Str2SQL(.ManifestNumber)
                End If

                ' The column list and the VALUES list below must keep the same order and count;
                ' adding a column means adding it at matching positions in both.
                sSQL &= " INSERT INTO [TMS_Manifest] "
                sSQL &= " ( "
                sSQL &= "  [ManifestNumber] "
                sSQL &= ", [DateEntered] "
                sSQL &= ", [FromDepotID] "
                sSQL &= ", [ToDepotID] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [EstStartDateTime] "
                sSQL &= ", [EstFinishDateTime] "
                sSQL &= ", [ActStartDateTime] "
                sSQL &= ", [ActFinishDateTime] "
                sSQL &= ", [StartOdometer] "
                sSQL &= ", [FinishOdometer] "
                sSQL &= ", [RouteCodeID] "
                sSQL &= ", [VehicleTypeID] "
                sSQL &= ", [LoadTypeID] "
                sSQL &= ", [LoadedBy] "
                sSQL &= ", [SealNumber] "
                sSQL &= ", [DriverID] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [FleetID] "
                sSQL &= ", [TruckID] "
                sSQL &= ", [SubcontractorID] "
                sSQL &= ", [SubcontractorRegNo] "
                sSQL &= ", [SubcontractorInvoiceRef] "
                sSQL &= ", [SubcontractorCost] "
                sSQL &= ", [CarrierID] "
                sSQL &= ", [Vessel] "
                sSQL &= ", [CarrierInvoiceRef] "
                sSQL &= ", [CarrierCost] "
                sSQL &= ", [Note] "
                sSQL &= ", [ManifestKilometres] "
                sSQL &= ", [ManifestHours] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [FromLocationType] "
                sSQL &= ", [ToLocationType] "
                ' FinancialStatusID and LabelsVerifiedFlag are written only on insert;
                ' GetSQL_Update_TMS_Manifest leaves them unchanged afterwards.
                sSQL &= ", [FinancialStatusID] "
                sSQL &= ", [OverrideCarrierCost] "
                sSQL &= ", [OverrideSubCost] "
                sSQL &= ", [TotalCosts] "
                sSQL &= ", [IsParent] "
                sSQL &= ", [ParentID] "
                sSQL &= ", [DeliveryRunID] "
                sSQL &= ", [BulkSlipPrintNeededFlag] "
                sSQL &= ", [ChargedHours] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= ", [IsDriverToldStartTime] "
                sSQL &= ", [PrintedFlag] "
                sSQL &= ", [PrintCount] "
                sSQL &= ", [LabelsVerifiedFlag] "
                sSQL &= ", [SentToCarrierFlag] "
                sSQL &= ", [ExternalReference] "
                sSQL &= ", [TotalRevenue] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [ExportedToFleetManager] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The first value is the batch variable set above, not a literal, which is what
                ' lets bUseAutoNo switch the number source without changing the column list.
                sSQL &= "  @ManifestNo "
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSQL &= ", " & CStr(.FromDepotID)
                sSQL &= ", " & CStr(.ToDepotID)
                sSQL &= ", " & CStr(.StatusID)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EstStartDateTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EstFinishDateTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ActStartDateTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ActFinishDateTime)
                sSQL &= ", " & CStr(.StartOdometer)
                sSQL &= ", " & CStr(.FinishOdometer)
                sSQL &= ", " & CStr(.RouteCodeID)
                sSQL &= ", " & CStr(.VehicleTypeID)
                sSQL &= ", " & CStr(.LoadTypeID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LoadedBy)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SealNumber)
                sSQL &= ", " & CStr(.DriverID)
                sSQL &= ", " & CStr(.DebtorID)
                sSQL &= ", " & CStr(.FleetID)
                sSQL &= ", " & CStr(.TruckID)
                sSQL &= ", " & CStr(.SubcontractorID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SubcontractorRegNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SubcontractorInvoiceRef)
                sSQL &= ", " & CStr(.SubcontractorCost)
                sSQL &= ", " & CStr(.CarrierID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Vessel)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CarrierInvoiceRef)
                sSQL &= ", " & CStr(.CarrierCost)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Note)
                sSQL &= ", " & CStr(.ManifestKilometres)
                sSQL &= ", " & CStr(.ManifestHours)
                ' LastUpdated and, further down, DateCreated both take GetDate(), so a new row
                ' starts with equal creation and update times.
                sSQL &= ", GetDate() "
                sSQL &= ", " & CStr(.FromLocationType)
                sSQL &= ", " & CStr(.ToLocationType)
                sSQL &= ", " & CStr(.FinancialStatusID)
                sSQL &= ", " & CStr(CInt(.OverrideCarrierCost))
                sSQL &= ", " & CStr(CInt(.OverrideSubCost))
                sSQL &= ", " & CStr(.TotalCosts)
                sSQL &= ", " & CStr(CInt(.IsParent))
                sSQL &= ", " & CStr(.ParentID)
                sSQL &= ", " & CStr(.DeliveryRunID)
                sSQL &= ", " & CStr(CInt(.BulkSlipPrintNeededFlag))
                sSQL &= ", " & CStr(.ChargedHours)
                ' EnteredByID and UpdatedByID both take the current handler user, so the object's
                ' EnteredByID is ignored on insert.
                sSQL &= ", " & CStr(typConnection.chlHandler.UserID)
                sSQL &= ", " & CStr(typConnection.chlHandler.UserID)
                sSQL &= ", " & CStr(CInt(.IsDriverToldStartTime))
                sSQL &= ", " & CStr(CInt(.PrintedFlag))
                sSQL &= ", " & CStr(.PrintCount)
                sSQL &= ", " & CStr(CInt(.LabelsVerifiedFlag))
                sSQL &= ", " & CStr(CInt(.SentToCarrierFlag))
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalReference)
                ' TotalRevenue is inserted but TotalRevenueUpdated is not listed, so that column
                ' gets whatever the table supplies.
                sSQL &= ", " & CStr(.TotalRevenue)
                sSQL &= ", GetDate() "
                sSQL &= ", " & CStr(CInt(.ExportedToFleetManager))
                sSQL &= " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Produces a DELETE for the single row matching the object's ID; only the ID property is read,
    ''' so the other fields may hold anything.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_Manifest(ByVal typTMS_Manifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Try

            sSQL = " DELETE [TMS_Manifest] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(typTMS_Manifest.ID)

        Catch ex As Exception
            ' As in the other builders, failure returns the logging call so that executing the
            ' result never deletes on a half-built statement.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a fixed column list from TMS_Manifest followed by sCondition, unchanged. The
    ''' condition must start with a space and its own keyword, for example " WHERE [ID] = 12" or "
    ''' ORDER BY [ManifestNumber]". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Manifest(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ManifestNumber] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [FromDepotID] "
            sSQL &= ", [ToDepotID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [EstStartDateTime] "
            sSQL &= ", [EstFinishDateTime] "
            sSQL &= ", [ActStartDateTime] "
            sSQL &= ", [ActFinishDateTime] "
            sSQL &= ", [StartOdometer] "
            sSQL &= ", [FinishOdometer] "
            sSQL &= ", [RouteCodeID] "
            sSQL &= ", [VehicleTypeID] "
            sSQL &= ", [LoadTypeID] "
            sSQL &= ", [LoadedBy] "
            sSQL &= ", [SealNumber] "
            sSQL &= ", [DriverID] "
            sSQL &= ", [FleetID] "
            sSQL &= ", [TruckID] "
            sSQL &= ", [SubcontractorID] "
            sSQL &= ", [SubcontractorRegNo] "
            sSQL &= ", [SubcontractorInvoiceRef] "
            sSQL &= ", [SubcontractorCost] "
            sSQL &= ", [CarrierID] "
            sSQL &= ", [Vessel] "
            sSQL &= ", [CarrierInvoiceRef] "
            sSQL &= ", [CarrierCost] "
            sSQL &= ", [Note] "
            ' UserDef1, UserDef2, CarrierInvoiceID and DepartmentID are read here but never
            ' written by the insert or update builders in this class.
            sSQL &= ", [UserDef1] "
            sSQL &= ", [UserDef2] "
            sSQL &= ", [ManifestKilometres] "
            sSQL &= ", [ManifestHours] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [FromLocationType] "
            sSQL &= ", [ToLocationType] "
            sSQL &= ", [FinancialStatusID] "
            sSQL &= ", [OverrideCarrierCost] "
            sSQL &= ", [OverrideSubCost] "
            sSQL &= ", [TotalCosts] "
            sSQL &= ", [CarrierInvoiceID] "
            sSQL &= ", [DebtorID] "
            sSQL &= ", [IsParent] "
            sSQL &= ", [ParentID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= ", [BulkSlipPrintNeededFlag] "
            sSQL &= ", [ChargedHours] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [UpdatedByID] "
            sSQL &= ", [IsDriverToldStartTime] "
            sSQL &= ", [PrintedFlag] "
            sSQL &= ", [PrintCount] "
            sSQL &= ", [LabelsVerifiedFlag] "
            sSQL &= ", [SentToCarrierFlag] "
            sSQL &= ", [ExternalReference] "
            sSQL &= ", [TotalRevenue] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [ExportedToFleetManager], [DepartmentID] "
            sSQL &= " FROM [TMS_Manifest] "
            ' The condition is appended as given, with nothing added or checked, so the caller
            ' owns its syntax and content.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    'New Manifest Filters - Start
    Private Shared Function GetSQL_FilterForLineHaul(ByVal lstSubManifest As List(Of cls_TMS_Manifest), ByVal typTrackingParams As clsTrackingParams, ByVal lManifestFromDepotID As Long, ByVal lManifestsToDepotID As Long, ByVal bShowAll As Boolean, ByVal typConnection As clsConnectionVars) As String
        ' Builds one parenthesised OR-group. It matches tracking rows at the manifest's from-depot
        ' (location type DepotLocationID) whose consignment delivers somewhere else. Groups for
        ' sub-manifests are added inside the same outer brackets so the whole fragment can be
        ' ANDed into a query as one unit.
        Dim sSQL As String = ""

        Try
            sSQL &= " ( " & vbNewLine
            sSQL &= "   ( " & vbNewLine
            ' Example: from-depot 4, to-depot 9, bShowAll False gives (( TRK.LocationReferenceID =
            ' 4 AND TRK.LocationReferenceTypeID = <DepotLocationID> AND C.DeliveryDepotID <> 4 AND
            ' C.DeliveryDepotID = 9 ) ...). With bShowAll True, the "= 9" test is dropped, so
            ' every consignment leaving depot 4 matches.
            sSQL &= "     TRK.[LocationReferenceID] = " & lManifestFromDepotID & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceTypeID] = " & typTrackingParams.DepotLocationID & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     C.[DeliveryDepotID] <> " & lManifestFromDepotID & vbNewLine
            If Not bShowAll Then
                sSQL &= "     AND " & vbNewLine
                sSQL &= "     C.[DeliveryDepotID] = " & lManifestsToDepotID & vbNewLine
            End If
            sSQL &= "   ) " & vbNewLine
            ' Sub-manifest groups are only built when the list has entries; each begins with OR,
            ' so it needs the group closed just above in front of it.
            If lstSubManifest.Count > 0 Then
                sSQL &= GetSQL_FilterForLineHaulSubManifest(lstSubManifest, typTrackingParams, bShowAll, typConnection)
            End If
            ' This closing bracket pairs with the opening one at the top, keeping the ORs from
            ' mixing with conditions the caller ANDs around the fragment.
            sSQL &= " ) " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns one "OR ( ... )" group per sub-manifest, using that sub-manifest's own FromDepotID
    ''' and ToDepotID in the same pattern as the main line-haul test. An empty list yields an empty
    ''' string. The result starts with OR, so it is only valid after an existing condition.
    ''' </summary>
    Private Shared Function GetSQL_FilterForLineHaulSubManifest(ByVal lstSubManifest As List(Of cls_TMS_Manifest), ByVal typTrackingParams As clsTrackingParams, ByVal bShowAll As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim sLineHaulSubFilter As String

        Try

            sLineHaulSubFilter = ""
            sLineHaulSubFilter = ""
            ' Example: sub-manifests 6→9 and 7→9 with bShowAll False add two groups, one for
            ' tracking at depot 6 and one for depot 7, each restricted to delivery depot 9.
            For Each objSubManifest As cls_TMS_Manifest In lstSubManifest
                sLineHaulSubFilter &= "   OR " & vbNewLine
                sLineHaulSubFilter &= "   ( " & vbNewLine
                sLineHaulSubFilter &= "     TRK.[LocationReferenceID] = " & objSubManifest.FromDepotID & vbNewLine
                sLineHaulSubFilter &= "     AND " & vbNewLine
                sLineHaulSubFilter &= "     TRK.[LocationReferenceTypeID] = " & typTrackingParams.DepotLocationID & vbNewLine
                sLineHaulSubFilter &= "     AND " & vbNewLine
                sLineHaulSubFilter &= "     C.[DeliveryDepotID] <> " & objSubManifest.FromDepotID & vbNewLine
                If Not bShowAll Then
                    sLineHaulSubFilter &= "     AND " & vbNewLine
                    sLineHaulSubFilter &= "     C.[DeliveryDepotID] = " & objSubManifest.ToDepotID & vbNewLine
                End If
                sLineHaulSubFilter &= "   ) " & vbNewLine
            Next
            ' The result is assigned only after the loop finishes, so the returned text is either
            ' every group or an empty string.
            sSQL = sLineHaulSubFilter
        Catch ex As Exception
            ' This path does not substitute the logging call; sSQL is still empty, so the caller's
            ' fragment simply has no sub-manifest groups.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Private Shared Function GetSQL_FilterForPickup(ByVal lManifestFromDepotID As Long, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As clsConnectionVars) As String
        ' Matches consignments whose pickup depot is the tracking location. That location must be
        ' of type PickupLocationID and equal to the manifest's from-depot, and the tracking row
        ' must be in PickupStatusID. Both IDs come from typTrackingParams.
        Dim sSQL As String = ""

        Try
            sSQL &= " ( " & vbNewLine
            ' Comparing C.PickupDepotID with TRK.LocationReferenceID ties each consignment to the
            ' tracking row at its own pickup depot, not merely any tracking row at that depot.
            sSQL &= "     C.[PickupDepotID] = TRK.[LocationReferenceID] " & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceTypeID] = " & typTrackingParams.PickupLocationID & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceID] = " & lManifestFromDepotID & vbNewLine
            sSQL &= "     AND " & vbNewLine
            ' There is no line break before the closing bracket, but the next fragment starts with
            ' a space, so the text stays valid SQL.
            sSQL &= "     [TRK].[StatusID] = " & typTrackingParams.PickupStatusID
            sSQL &= " ) " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_FilterForOffsitePickup(ByVal lManifestFromDepotID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Works like the pickup filter, but accepts two location types and two statuses. It also
        ' ANDs the condition returned by GetSQL_InGreaterThanOutStatement. Unlike the other
        ' filters, it is public and gets its IDs from parameter lookups rather than from a
        ' clsTrackingParams object.
        Dim sSQL As String = ""

        Try
            sSQL &= " ( " & vbNewLine
            sSQL &= "     C.[PickupDepotID] = TRK.[LocationReferenceID] " & vbNewLine
            sSQL &= "     AND " & vbNewLine
            ' Both location-type IDs come from the TRACKING_LOCATION parameter group through
            ' clsParamVar.GetID, taking NumField1 of the entries requested, and are placed in an
            ' IN list.
            sSQL &= "     TRK.[LocationReferenceTypeID] IN( " & _
                        clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 7, ReturnTypes.NumField1, False)
            sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3, ReturnTypes.NumField1, False) & ")" & vbNewLine
            sSQL &= "     AND " & vbNewLine
            sSQL &= "     TRK.[LocationReferenceID] = " & lManifestFromDepotID & vbNewLine
            sSQL &= "     AND " & vbNewLine
            ' The accepted tracking statuses come from the TRACKING_STATUS parameter group in the
            ' same way, so changing those parameter entries changes which rows this filter
            ' selects.
            sSQL &= "     [TRK].[StatusID] IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 16, ReturnTypes.NumField1, False)
            sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 19, ReturnTypes.NumField1, False) & ")" & vbNewLine
            ' This extra test is joined with AND inside the same brackets, so it narrows the rows
            ' already matched by depot, location type and status.
            sSQL &= "    AND " & GetSQL_InGreaterThanOutStatement(typConnection)


            sSQL &= " ) " & vbNewLine

        Catch ex As Exception
            ' Errors are reported through the handler, and the method then returns sSQL as it
            ' stands at that point.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    'New Manifest Filters - End

End Class
