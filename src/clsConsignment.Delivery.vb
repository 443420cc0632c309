' Works out expected delivery and pickup dates and runs several consignment status workflows:
' showing debtor notes, reading import exception flags, reversing a delivery, moving status on
' when manifest lines change, auto-delivering, and choosing a transport mode. Date requests pass
' from the consignment overload of GetDeliveryDate to the ID overload, which finds the charge
' zone's transit days and hands them to CalculateDeliveryDate. CalculateDeliveryDate and
' CalculatePickupDate step one day at a time, skipping weekends when a client preference says so
' and skipping days that have unavailable-date entries. Charge zone records can be cached in the
' shared _typChargeZone, which every caller in the process uses.
' UpdateConsignmentStatusFromManifestLineUpdate calls DeliverAutoConsignment for pickup lines, and
' every method reports errors through typConnection.chlHandler and returns a fallback value
' instead of throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports DBConnector.clsExtensions
Imports ICS_Security.clsSecurityHelper
Imports DBStructure.clsParamVar
Imports CommonLibrary


Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails


#Region " Calculate Delivery Date Variables "


#End Region


#Region " Calculate Delivery Date Functions "


    ''' <summary>
    ''' Unpacks the consignment's charge zone, depots, debtor, receiver and Yes/No flags and passes
    ''' them to the ID-based overload, always with True so the shared charge zone cache is bypassed.
    ''' Each Yes/No flag becomes True only when it equals YesNoType.Yes. If an exception is caught,
    ''' the current date and time are returned.
    ''' </summary>
    Public Shared Function GetDeliveryDate(ByVal typConsignment As cls_TMS_Consignment,
                                ByVal typConnection As clsConnectionVars,
                                Optional ByVal dtePickupDate As Date = Nothing) As Date

        Try
            ' An omitted Date parameter holds the type's default value, so comparing with Nothing
            ' detects it and falls back to the consignment's own PickupDate.
            If dtePickupDate = Nothing Then dtePickupDate = typConsignment.PickupDate

            Return GetDeliveryDate(typConsignment.ChargeZoneID,
                                   dtePickupDate,
                                   typConnection,
                                   e_UnavailableDateType.TMS,
                                   typConsignment.PickupDepotID,
                                   typConsignment.DeliveryDepotID,
                                   typConsignment.DebtorID,
                                   typConsignment.ReceiverID,
                                   True,
                                   typConsignment.AutoDelivery = DBConnector.YesNoType.Yes,
                                   typConsignment.AutoPickup = DBConnector.YesNoType.Yes,
                                   typConsignment.DirectDeliveryFlag = DBConnector.YesNoType.Yes)

        Catch ex As Exception
            ' After the error is reported, control falls through to Return Now, so callers get the
            ' current moment instead of a calculated date.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, vbCritical)
        End Try

        Return Now

    End Function

    ''' <summary>
    ''' Finds the number of days to count and then lets CalculateDeliveryDate walk the calendar.
    ''' Charge zone 0 means no zone: the count is 0 when auto delivery, auto pickup or direct
    ''' delivery is set, and 1 otherwise. Any other zone uses that zone's TransitDays. If an
    ''' exception is caught, the value returned is the one set before the failure, which is Now
    ''' unless the calculation had already finished.
    ''' </summary>
    Public Shared Function GetDeliveryDate(ByVal iChargeZoneID As Integer,
                                           ByVal dteStartingDate As Date,
                                           ByVal typConnection As clsConnectionVars,
                                           ByVal eTypeID As e_UnavailableDateType,
                                           ByVal iSenderDepotID As Integer,
                                           ByVal iReceiverDepotID As Integer,
                                           ByVal iDebtorID As Integer,
                                           ByVal iSenderReceiverID As Integer,
                                           Optional ByVal bDoNotCacheChargeZone As Boolean = False,
                                           Optional ByVal bAutoDelivery As Boolean = False,
                                           Optional ByVal bAutoPickup As Boolean = False,
                                           Optional ByVal bDirectDelivery As Boolean = False) As Date
        ' Starts as Now so that a failure before the calculation still returns a date.
        Dim dteDeliveryDate As Date = Now
        Try
            Dim iDeliveryDays As Integer


            ' Example: zone 0 with no flags set gives 1 day, so the result is the first countable
            ' day after the start date. With auto delivery set, 0 days returns the start date
            ' unchanged.
            If iChargeZoneID = 0 Then
                If bAutoDelivery Or bAutoPickup Or bDirectDelivery Then
                    iDeliveryDays = 0
                Else
                    iDeliveryDays = 1
                End If
            Else

                ' When True, the zone is read fresh and the shared cache is neither read nor
                ' changed.
                If bDoNotCacheChargeZone Then
                    iDeliveryDays = clsChargeZone.GetChargeZone(iChargeZoneID,
                                                                typConnection).TransitDays
                Else

                    ' The cache is reloaded when it is empty, holds ID 0, or holds a different
                    ' zone. Back-to-back calls for the same zone therefore reuse one record, and a
                    ' call for a new zone replaces it for every later caller.
                    If _typChargeZone Is Nothing OrElse _typChargeZone.ID = 0 OrElse _typChargeZone.ID <> iChargeZoneID Then
                        _typChargeZone = clsChargeZone.GetChargeZone(iChargeZoneID,
                                                                     typConnection)
                    End If
                    iDeliveryDays = _typChargeZone.TransitDays
                End If
            End If
            ' Zone, auto flags and cache only choose the day count; weekends and unavailable dates
            ' are handled from here on.
            dteDeliveryDate = CalculateDeliveryDate(dteStartingDate,
                                                    iDeliveryDays,
                                                    eTypeID,
                                                    iSenderDepotID,
                                                    iReceiverDepotID,
                                                    iDebtorID,
                                                    iSenderReceiverID,
                                                    typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, vbCritical)
        End Try
        Return dteDeliveryDate
    End Function

    ''' <summary>
    ''' Counts forward iDeliveryDays countable days from dteStartingDate and returns the date on
    ''' which the count runs out. The start date itself is never examined. A day counts only when it
    ''' is not a weekend (if the preference is on) and has no unavailable-date entries for the given
    ''' type, depots, debtor and sender/receiver. Because only AddDays is used, the time of day in
    ''' the start date is kept in the result.
    ''' </summary>
    Private Shared Function CalculateDeliveryDate(ByVal dteStartingDate As Date,
                                                  ByVal iDeliveryDays As Integer,
                                                  ByVal eTypeID As e_UnavailableDateType,
                                                  ByVal iSenderDepotID As Integer,
                                                  ByVal iReceiverDepotID As Integer,
                                                  ByVal iDebtorID As Integer,
                                                  ByVal iSenderReceiverID As Integer,
                                                  ByVal typConnection As clsConnectionVars
                                                  ) As Date
        Dim dteDeliveryDate As Date = dteStartingDate
        Try

            Dim iCount As Integer = iDeliveryDays
            ' The same preference key is read by CalculatePickupDate, so both calculations follow
            ' one weekend rule. No is passed as the default value.
            Dim bExcludeWeekends As Boolean = clsClientPreferences.GetClientPrefYesNo _
                                                           ("CN_EXCLUDE_WEEKENDS_FOR_DELIVERY_DAY",
                                                            typConnection,
                                                            DBConnector.YesNoType.No)
            Dim bIsWeekend As Boolean = False
            Dim bIsUnavailableDate As Boolean = False

            ' Example: start on a Friday with 2 days and weekends excluded, with no unavailable
            ' dates. Saturday and Sunday are skipped, Monday brings the count to 1 and Tuesday
            ' brings it to 0, so the result is Tuesday. With weekends not excluded, the result
            ' would be Sunday.
            While iCount <> 0

                ' Both flags are reset on every pass so that a skipped day does not carry over to
                ' the next one.
                bIsWeekend = False
                bIsUnavailableDate = False
                dteDeliveryDate = dteDeliveryDate.AddDays(1)
                If bExcludeWeekends = True Then
                    'As this is being calculated after the date has been incremented already we need to check for next days day of week
                    If dteDeliveryDate.DayOfWeek = DayOfWeek.Saturday OrElse
                       dteDeliveryDate.DayOfWeek = DayOfWeek.Sunday Then
                        bIsWeekend = True
                    End If
                End If

                ' The count result is used as a condition, so any non-zero count of unavailable
                ' entries marks the day as unavailable.
                If clsUnavailableDates.Get_UnavailableDateCount(dteDeliveryDate, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection) Then
                    bIsUnavailableDate = True
                End If

                ' Skipped days still move the date forward but leave iCount unchanged, so each
                ' skip pushes the result one day further out.
                If bIsWeekend = False AndAlso bIsUnavailableDate = False Then
                    iCount -= 1
                End If
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, vbCritical)
        End Try
        Return dteDeliveryDate
    End Function

    ''' <summary>
    ''' Moves a pickup date off a blocked start date. The number of unavailable entries on the start
    ''' date sets how many countable days to step. Each later day is judged by the same weekend and
    ''' unavailable-date rules as CalculateDeliveryDate. Example: a Monday start with one entry and
    ''' a free Tuesday returns Tuesday. A start date with no entries is returned unchanged, and an
    ''' exception returns whatever date had been reached.
    ''' </summary>
    Public Shared Function CalculatePickupDate(ByVal dteStartingDate As Date,
                                                  ByVal eTypeID As e_UnavailableDateType,
                                                  ByVal iSenderDepotID As Integer,
                                                  ByVal iReceiverDepotID As Integer,
                                                  ByVal iDebtorID As Integer,
                                                  ByVal iSenderReceiverID As Integer,
                                                  ByVal typConnection As clsConnectionVars
                                                  ) As Date
        Dim dtePickupDate As Date = dteStartingDate
        Try

            Dim iCount As Integer = 0
            Dim bExcludeWeekends As Boolean = clsClientPreferences.GetClientPrefYesNo _
                                                           ("CN_EXCLUDE_WEEKENDS_FOR_DELIVERY_DAY",
                                                            typConnection,
                                                            DBConnector.YesNoType.No)
            Dim bIsWeekend As Boolean = False
            Dim bIsUnavailableDate As Boolean = False

            ' Only here is the start date itself checked. After this, only the days that follow it
            ' are tested.
            iCount = clsUnavailableDates.Get_UnavailableDateCount(dteStartingDate, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection)
            While iCount <> 0

                bIsWeekend = False
                bIsUnavailableDate = False
                ' The date is advanced before it is tested, so the first day examined is the day
                ' after the start date.
                dtePickupDate = dtePickupDate.AddDays(1)
                If bExcludeWeekends = True Then
                    'As this is being calculated after the date has been incremented already we need to check for next days day of week
                    If dtePickupDate.DayOfWeek = DayOfWeek.Saturday OrElse
                       dtePickupDate.DayOfWeek = DayOfWeek.Sunday Then
                        bIsWeekend = True
                    End If
                End If

                ' Uses the same non-zero-means-unavailable test as the delivery calculation, with
                ' the same type, depot, debtor and sender/receiver filters.
                If clsUnavailableDates.Get_UnavailableDateCount(dtePickupDate, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection) Then
                    bIsUnavailableDate = True
                End If

                If bIsWeekend = False AndAlso bIsUnavailableDate = False Then
                    iCount -= 1
                End If
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                                  ex, vbCritical)
        End Try
        Return dtePickupDate
    End Function



#End Region


#Region " Show Debtor Notes "


    ''' <summary>
    ''' Shows the debtor's notes in a message box and returns True only when the box was actually
    ''' shown. Empty notes return False without reading the system preference. Notes are also not
    ''' shown while the Consignment_Debtor_Notes preference is anything but Yes. If Notes is
    ''' Nothing, reading Length throws, the exception is reported, and the method returns False.
    ''' </summary>
    Public Shared Function ShowDebtorNotes(ByVal typDebtor As cls_Debtor,
                                      ByVal typConnection As clsConnectionVars) As Boolean

        Dim bShownForm As Boolean = False

        Try
            If typDebtor.Notes.Length > 0 Then

                If clsSystemPreferences.GetSystemPreferences_ReturnYesNo(clsSystemPreferencesCode.Consignment_Debtor_Notes,
                                                                  ManageParameters.ReturnTypes.ID,
                                                                  typConnection) = DBConnector.YesNoType.Yes Then

                    ' The message box is modal, so the calling code waits here until the user
                    ' presses OK.
                    MessageBox.Show(typDebtor.Notes, "Debtor Notes", MessageBoxButtons.OK)

                    bShownForm = True
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex,
                                                 vbCritical)
        End Try

        Return bShownForm

    End Function


#End Region

#Region " Consignment Import Exception Functions "

    ''' <summary>
    ''' Reports which of three import exceptions are recorded for the consignment by setting ByRef
    ''' flags. The method only ever sets a flag to True and never clears one, so callers must set
    ''' all three to False before calling. Several rows combine, so any matching row is enough to
    ''' raise its flag. If the query returns no rows or fails, all flags are left as the caller
    ''' passed them.
    ''' </summary>
    Public Shared Sub IsImportReferenceExceptionType(ByVal typConsignment As cls_TMS_Consignment,
                                          ByRef bDuplicateImportConsignmentRefernce As Boolean,
                                          ByRef bDuplicateImportCustomerReference As Boolean,
                                          ByRef bBlankConsignmentReference As Boolean,
                                          ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = ""

            Dim dtsData As DataSet
            ' Each exception type ID is looked up by its Code in the
            ' CONSIGNMENT_IMPORT_EXCEPTION_TYPE parameter list and converted to a number with Val,
            ' so that it can be compared with the row values below.
            Dim lDuplicateRefErrorID As Long = Val(GetValue(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE",
                                                           ManageParameters.ReturnTypes.Code,
                                                           "DUPLICATE_REFERNCE_EXCEPTION",
                                                           ManageParameters.ReturnTypes.ID,
                                                           False,
                                                           False))

            Dim lDuplicateImportCustomerReference As Long = Val(GetValue(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE",
                                                           ManageParameters.ReturnTypes.Code,
                                                           "DUPLICATE_CUSTOMER_REFERENCE_EXCEPTION",
                                                           ManageParameters.ReturnTypes.ID,
                                                           False,
                                                           False))

            Dim lBlankRefException As Long = Val(GetValue(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE",
                                                           ManageParameters.ReturnTypes.Code,
                                                           "BLANK_CONSIGNMENT_REFERENCE",
                                                           ManageParameters.ReturnTypes.ID,
                                                           False,
                                                           False))

            ' Clears any error the shared connector is already holding before this query runs.
            typConnection.dbcConnector.ClearErrorException()

            ' Reads every exception row stored for this consignment ID. The three type IDs above
            ' decide which flags the rows set.
            strSQL = "Select ConsignmentID, ConsignmentImportExceptionTypeID From [TMS_CNImportExceptions] Where ConsignmentID = " & typConsignment.ID
            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only the rows-present case is handled. An empty result or an Error state leaves the
            ' flags untouched, without reporting anything.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsData.Tables(0).Rows
                        ' Each row is compared with all three IDs independently, so a row whose
                        ' type ID matches more than one lookup sets every matching flag.
                        Dim lExceptionTypeID As Long = Val(dtrRow("ConsignmentImportExceptionTypeID"))

                        If lExceptionTypeID = lDuplicateRefErrorID Then
                            bDuplicateImportConsignmentRefernce = True
                        End If

                        If lExceptionTypeID = lDuplicateImportCustomerReference Then
                            bDuplicateImportCustomerReference = True
                        End If

                        If lExceptionTypeID = lBlankRefException Then
                            bBlankConsignmentReference = True
                        End If
                    Next

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, vbCritical)
        End Try
    End Sub
#End Region

#Region "Reverse Deliver"

    ''' <summary>
    ''' Undoes a delivery. Only consignments whose physical status maps to Delivered or
    ''' ContainerReturnRequired are changed. The method stops if any manifest line for the
    ''' consignment has a next-planning record at the TRACKING_LOCATION resolved from 2. Otherwise,
    ''' in one transaction, it deletes those planning records, reopens the latest planning record at
    ''' the delivery depot, and resets the consignment and customer order statuses. It returns True
    ''' when the transaction commits, and also for a consignment that needed no change.
    ''' </summary>
    Public Shared Function ReverseDelivery(ByVal lConsignmentID As Long,
                                           ByVal typConnection As clsConnectionVars) As Boolean
        Try

            Dim strSQL As String = ""
            Dim typConsignment As cls_TMS_Consignment = GetConsignment(lConsignmentID, typConnection, True)
            Dim dtsData As DataSet
            Dim bResult As Boolean

            ' GetEnum maps the stored PhysicalStatusID, via NumField1 of CONSIGN_OPER_STATUS, to
            ' an eConsignOperStatus value. Both listed states fall through to the reversal steps
            ' below.
            Select Case GetEnum(typConnection, "CONSIGN_OPER_STATUS", typConsignment.PhysicalStatusID, ManageParameters.ReturnTypes.NumField1, False)
                Case eConsignOperStatus.Delivered, eConsignOperStatus.ContainerReturnRequired

                Case Else
                    ' Any other status shows a message and returns True without touching the
                    ' database, so callers see it as a success rather than an error.
                    typConnection.chlHandler.MLMsg_Handler("clsConsignment_1", vbExclamation)
                    Return True
            End Select

            ' TOP 1 is enough because only whether a row exists matters: one pending manifest line
            ' blocks the whole reversal.
            strSQL = "SELECT TOP 1 TMS_ManifestLine.ID FROM TMS_ManifestLine "
            strSQL &= "INNER JOIN TMS_ConsignmentPlanning ON TMS_ConsignmentPlanning.ID = TMS_ManifestLine.NextPlanningID "
            strSQL &= " WHERE TMS_ManifestLine.ConsignmentID = " & lConsignmentID
            strSQL &= " AND TMS_ConsignmentPlanning.LocationReferenceTypeID = " & GetID(typConnection, "TRACKING_LOCATION", 2, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine

            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty result (True) is the only case that falls through and lets the reversal go
            ' ahead.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.False
                    ' There are pending manifest records
                    typConnection.chlHandler.MLMsg_Handler("clsConsignment_2", vbExclamation)
                    Return False

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                                  typConnection.dbcConnector.GetErrorException(), vbCritical)

                    Return False
            End Select

            ' Split state is read before the transaction starts and chooses which of the two
            ' reopen queries is run.
            typConsignment._IsSplit = IsConsignmentSplit(lConsignmentID, typConnection)

            ' From this point every write goes through ExecTransaction. The writes are then
            ' committed together or rolled back together at the end.
            If Not typConnection.dbcConnector.BeginTransaction Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                                  typConnection.dbcConnector.GetErrorException(), vbCritical)

                Return False
            End If

            ' Delete the NextPlanning record
            strSQL = "DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignmentID
            strSQL &= " AND LocationReferenceTypeID  = " & GetID(typConnection, "TRACKING_LOCATION", 2, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
            ' Each later step runs only while bResult is still True, so the first failure skips
            ' every remaining write and leads to the rollback below.
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bResult Then
                ' For a split consignment, each item line's most recent planning row (highest ID)
                ' at the TRACKING_LOCATION resolved from 3 and the delivery depot is reopened.
                ' Otherwise only the single most recent consignment-level row, which has
                ' CNItemLineID 0, is reopened.
                If typConsignment._IsSplit Then
                    ' Reopening clears OutActualFlag and sets StatusID to the TRACKING_STATUS
                    ' resolved from 3. The INNER JOIN limits the update to the planning IDs chosen
                    ' by the subquery.
                    strSQL = "UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 0, StatusID = " & GetID(typConnection, "TRACKING_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
                    strSQL &= "FROM TMS_ConsignmentPlanning " & vbNewLine
                    strSQL &= "INNER JOIN ( " & vbNewLine
                    strSQL &= " " & vbTab & "SELECT TMS_CNItemLine.ID, (SELECT TOP 1 ID FROM TMS_ConsignmentPlanning  "
                    strSQL &= vbNewLine
                    strSQL &= vbTab & "WHERE ConsignmentID = TMS_ConsignmentLine.ConsignmentID AND CNItemLineID = TMS_CNItemLine.ID "
                    strSQL &= vbNewLine
                    strSQL &= "   AND LocationReferenceTypeID = " & GetID(typConnection, "TRACKING_LOCATION", 3, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
                    strSQL &= vbTab & "AND LocationReferenceID = " & typConsignment.DeliveryDepotID & vbNewLine
                    strSQL &= vbTab & "ORDER BY ID DESC) AS PlanningID " & vbNewLine
                    strSQL &= vbTab & "FROM TMS_CNItemLine " & vbNewLine
                    strSQL &= vbTab & "INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
                    strSQL &= vbTab & "WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID & vbNewLine
                    strSQL &= ") AS Lines ON Lines.PlanningID = TMS_ConsignmentPlanning.ID " & vbNewLine
                Else
                    ' The vbTab characters between fragments act as the only whitespace between
                    ' clauses. Without them, the consignment ID would run straight into the next
                    ' AND.
                    strSQL = "UPDATE TMS_ConsignmentPlanning SET OutActualFlag = 0, StatusID = " & GetID(typConnection, "TRACKING_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
                    strSQL &= " FROM TMS_ConsignmentPlanning " & vbNewLine
                    strSQL &= "INNER JOIN ( "
                    strSQL &= vbTab & "SELECT TOP 1 ID AS PlanningID FROM TMS_ConsignmentPlanning  "
                    strSQL &= vbTab & "WHERE ConsignmentID = " & lConsignmentID
                    strSQL &= vbTab & "AND CNItemLineID = 0 "
                    strSQL &= vbTab & "AND LocationReferenceTypeID =  " & GetID(typConnection, "TRACKING_LOCATION", 3, ManageParameters.ReturnTypes.NumField1, False)
                    strSQL &= vbTab & "AND LocationReferenceID = " & typConsignment.DeliveryDepotID
                    strSQL &= vbTab & "ORDER BY ID DESC  "
                    strSQL &= ") AS Lines ON Lines.PlanningID = TMS_ConsignmentPlanning.ID "
                End If
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult Then
                ' Two statements go in one batch. The consignment's PhysicalStatusID is set to the
                ' CONSIGN_OPER_STATUS resolved from 4. The linked customer order changes to the
                ' value resolved from 9 only when it currently holds the value resolved from 7, so
                ' orders in any other state are left alone.
                strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID= " & GetID(typConnection, "CONSIGN_OPER_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)
                strSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID & vbNewLine
                strSQL &= " UPDATE CustomerOrder SET OperationalStatusID = " & GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 9, ManageParameters.ReturnTypes.NumField1, False)
                strSQL &= " FROM CustomerOrder "
                strSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.CustomerOrderID = CustomerOrder.ID "
                strSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID
                strSQL &= " AND CustomerOrder.OperationalStatusID = " & GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 7, ManageParameters.ReturnTypes.NumField1, False)
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult Then
                ' A failed commit turns bResult False, which then triggers the rollback and error
                ' report below.
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' Any failed step or failed commit rolls back the whole transaction and reports the
            ' error the connector is holding.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                                 typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                                  ex, vbCritical)
            Return False
        End Try

    End Function
#End Region

#Region "Update Consignment Status"

    ''' <summary>
    ''' Moves a consignment's status on after one of its manifest lines is updated. The delivery
    ''' depot may first be re-routed. For split consignments the method then checks whether all
    ''' items have reached the relevant location, and then picks the new status from the manifest
    ''' line type. When a status change was attempted, it also checks the record lock. It returns
    ''' the result of the last database step, or False when the consignment is locked or an
    ''' exception is caught.
    ''' </summary>
    Public Shared Function UpdateConsignmentStatusFromManifestLineUpdate(ByVal lConsignmentID As Long,
                                                                          ByVal eLineType As e_ManifestType,
                                                                          ByVal lConToDepotID As Long,
                                                                          ByVal ynAutoDelivery As DBConnector.YesNoType,
                                                       ByVal lConPhysicalStatusID As Long,
                                                       ByVal lFreightTypeID As Long,
                                                       ByVal sConsignmentNumber As String,
                                                       ByVal bIsSplit As Boolean,
                                                       ByVal lstCNItemLineID As List(Of Long),
                                                       ByVal lManifestFromDepotID As Long,
                                                       ByVal lManifestToDepotID As Long,
                                                       ByVal typConnection As clsConnectionVars) As Boolean
        Try

            Dim bResult As Boolean = True
            Dim bIsAllItemsAtLocation As Boolean
            Dim bResultConStatus As Boolean
            ' The freight type is consulted only for Delivery lines, to decide between
            ' ContainerReturnRequired and Delivered.
            Dim typFreightType As ManageParameters.cls_Param = GetClass(typConnection, "FREIGHT_TYPE", lFreightTypeID, False)
            ' Re-routing applies only to non-delivery lines whose manifest destination differs
            ' from the consignment's delivery depot, and only when that destination serves the
            ' receiver's pickup/delivery area. Example: delivery depot 4, manifest to depot 7, and
            ' depot 7 listed for the receiver area, so DeliveryDepotID becomes 7. This update runs
            ' through ExecSQL, not inside a transaction.
            If lConToDepotID <> lManifestToDepotID AndAlso eLineType <> e_ManifestType.Delivery Then
                Dim strSQL As String = ""
                strSQL = "SELECT AreaDepot.ID FROM TMS_Consignment "
                strSQL &= " INNER JOIN PickupDeliveryAreaDepot AS AreaDepot ON AreaDepot.PickupDeliveryAreaID = TMS_Consignment.ReceiverAreaID "
                strSQL &= " AND AreaDepot.DepotID = " & lManifestToDepotID
                strSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID
                Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

                ' An empty result or an error leaves the depot as it was and bResult True, so the
                ' status logic still runs.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.False Then
                    strSQL = "UPDATE TMS_Consignment SET TMS_Consignment.DeliveryDepotID = " & lManifestToDepotID & " WHERE ID = " & lConsignmentID
                    bResult = typConnection.dbcConnector.ExecSQL(strSQL)
                    ' Keeps the local depot ID in step with the database so the auto-delivery test
                    ' and the container checks below use the new depot.
                    If bResult Then lConToDepotID = lManifestToDepotID
                End If
            End If
            ' For non-split consignments this flag stays False. Pickup and Delivery lines still
            ' proceed through their bIsSplit = False test, but the container line types change
            ' status only when this flag is True.
            If bIsSplit Then
                Select Case eLineType
                    Case e_ManifestType.SupplyEmptyContainer, e_ManifestType.PickupEmptyContainer
                        bIsAllItemsAtLocation = clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID,
                                                                    e_LocationReferenceType.Pickup, lManifestFromDepotID, typConnection)
                    Case e_ManifestType.CollectEmptyContainer, e_ManifestType.ReturnEmptyContainer
                        bIsAllItemsAtLocation = clsCNItemLine.CheckAllContainersAtFinalLocation(lConsignmentID, lConToDepotID, typConnection)
                    Case Else
                        bIsAllItemsAtLocation = clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID,
                                                                    e_LocationReferenceType.Warehouse_Depot, lManifestFromDepotID, typConnection)
                End Select
            End If

            If bResult Then
                Select Case eLineType
                    Case e_ManifestType.Pickup
                        ' Auto delivery happens only when the pickup manifest leaves from the
                        ' consignment's own delivery depot. Example: delivery depot 7 and manifest
                        ' from depot 7 with AutoDelivery Yes, so destination records are written
                        ' and the status becomes Delivered. And is not short-circuiting, so both
                        ' comparisons are always evaluated.
                        If ynAutoDelivery = DBConnector.YesNoType.Yes And lConToDepotID = lManifestFromDepotID Then
                            bResult = DeliverAutoConsignment(lstCNItemLineID, lConsignmentID, bIsSplit, lConToDepotID, lConPhysicalStatusID, typConnection)

                            bResultConStatus = True
                        ElseIf bIsSplit = False Or bIsAllItemsAtLocation Then
                            bResult = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Confirmed, typConnection, eConsignFinStatus.NoChange, True, False, Nothing)
                            bResultConStatus = True
                        End If
                    Case e_ManifestType.Delivery
                        If bIsSplit = False Or bIsAllItemsAtLocation Then
                            ' For split Delivery lines, the earlier Warehouse_Depot result is
                            ' replaced by a check at the Destination location.
                            If bIsSplit Then
                                bIsAllItemsAtLocation = clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID,
                                                                                e_LocationReferenceType.Destination, lManifestFromDepotID, typConnection)
                            Else
                                bIsAllItemsAtLocation = True
                            End If

                            If bIsAllItemsAtLocation Then
                                ' Consignments already in Delivered or ContainerReturnRequired are
                                ' not set again, and bResultConStatus stays False, so the lock
                                ' check is skipped.
                                Select Case GetEnum(typConnection, "CONSIGN_OPER_STATUS", lConPhysicalStatusID, ManageParameters.ReturnTypes.NumField1, False)
                                    Case eConsignOperStatus.Delivered, eConsignOperStatus.ContainerReturnRequired

                                    Case Else
                                        ' A RETURNNEEDED flag of 1 on the freight type sends the
                                        ' consignment to ContainerReturnRequired; any other value
                                        ' marks it Delivered.
                                        If typFreightType.FlagField(e_ParamFreightTypeParameterFlags.RETURNNEEDED) = 1 Then
                                            bResult = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.ContainerReturnRequired, typConnection, eConsignFinStatus.NoChange, True, False, Nothing)
                                        Else
                                            bResult = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered, typConnection, eConsignFinStatus.NoChange, True, False, Nothing)
                                        End If
                                        bResultConStatus = True
                                End Select
                            End If
                        End If
                    Case e_ManifestType.SupplyEmptyContainer, e_ManifestType.PickupEmptyContainer
                        If bIsAllItemsAtLocation Then
                            bResult = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.ContainersSupplied, typConnection, eConsignFinStatus.NoChange, True, False, Nothing)
                            bResultConStatus = True
                        End If
                    Case e_ManifestType.CollectEmptyContainer, e_ManifestType.ReturnEmptyContainer

                        If bIsAllItemsAtLocation Then
                            bResult = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered, typConnection, eConsignFinStatus.NoChange, True, False, Nothing)
                            bResultConStatus = True
                        End If
                End Select
            End If

            ' The lock is checked only when a status change was attempted. A locked consignment
            ' shows the lock text and consignment number and returns False, even when the status
            ' calls above succeeded.
            If bResultConStatus Then
                'Check if the consignment is currently locked if it is exit function
                Dim strMessage As String = ""
                If clsRecordLock.CheckLock(eRecordLockType.Consignment, lConsignmentID, False, typConnection, strMessage, "", 0) Then
                    typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_50",
                                                            vbExclamation + vbOKOnly, strMessage, sConsignmentNumber)
                    Return False
                End If
            End If

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                ex, vbCritical)
            Return False
        End Try
    End Function

#End Region

#Region "Deliver Auto Consignment"

    ''' <summary>
    ''' Records item lines as arrived at the delivery depot, then marks the consignment Delivered
    ''' unless it is already Delivered or ContainerReturnRequired. For a split consignment,
    ''' Delivered is set only when every item is at the Destination location for this depot. It
    ''' returns False if writing the destination records fails or an exception is caught. Otherwise
    ''' it returns the status update's result, or True when no update was needed.
    ''' </summary>
    Public Shared Function DeliverAutoConsignment(ByVal lstCNItemLineID As List(Of Long),
                                                  ByVal lConsignmentID As Long,
                                                  ByVal bIsSplit As Boolean,
                                                  ByVal lDeliveryDepotID As Long,
                                                  ByVal lConPhysicalStatusID As Long,
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim bResult As Boolean
            ' Only ID and DeliveryDepotID are filled in, because these are the only consignment
            ' values this method hands to the SQL builder.
            Dim typNewConsignment As New cls_TMS_Consignment
            Dim strSQL As String = ""
            Dim eCurrStatusEnum As eConsignOperStatus
            typNewConsignment.ID = lConsignmentID
            typNewConsignment.DeliveryDepotID = lDeliveryDepotID
            strSQL = clsConsignmentLine.GetSQL_CreateDestinationRecord(typNewConsignment, lstCNItemLineID, typConnection)
            ' A failure here ends the delivery; otherwise a status update below gives the result.
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bResult Then Return False

            If bIsSplit Then
                'Check if all items are at destination
                If clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID,
                                                            e_LocationReferenceType.Destination, lDeliveryDepotID, typConnection) Then
                    ' The current status comes from the lConPhysicalStatusID the caller passed in,
                    ' not from a fresh read, so the caller's value must be up to date.
                    eCurrStatusEnum = GetEnum(typConnection, "CONSIGN_OPER_STATUS", lConPhysicalStatusID, ManageParameters.ReturnTypes.NumField1, False)
                    If eCurrStatusEnum <> eConsignOperStatus.Delivered AndAlso
                          eCurrStatusEnum <> eConsignOperStatus.ContainerReturnRequired Then
                        bResult = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered, typConnection, eConsignFinStatus.NoChange, True, False, Nothing)
                    End If
                End If
            Else
                eCurrStatusEnum = GetEnum(typConnection, "CONSIGN_OPER_STATUS", lConPhysicalStatusID, ManageParameters.ReturnTypes.NumField1, False)
                If eCurrStatusEnum <> eConsignOperStatus.Delivered AndAlso
                           eCurrStatusEnum <> eConsignOperStatus.ContainerReturnRequired Then

                    bResult = UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered, typConnection, eConsignFinStatus.NoChange, True, False, Nothing)
                End If
            End If
            ' When no status change was needed, this is the successful result of writing the
            ' destination records.
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                ex, vbCritical)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Uses the first JOB_REFERENCE_MAPPING entry for this debtor (NumField1) whose Code matches
    ''' the job reference, and takes its NumField2 as the transport mode. With no match,
    ''' lTransportModeID is used. Example: debtor 12, job reference 500, mapping Code 500 with
    ''' NumField2 3 gives mode 3. Returns False only when an exception is caught.
    ''' </summary>
    Public Shared Function SetTransportMode(ByRef typConsignment As cls_TMS_Consignment,
                                            lTransportModeID As Long,
                                            typConnection As clsConnectionVars) As Boolean
        Try
            ' Val reads the leading numeric part of Job_Reference, so a reference with trailing
            ' letters still matches on its digits.
            Dim lJaggaerReference As Long = Val(typConsignment.Job_Reference)
            ' The database query narrows the mappings to this debtor through NumField1, and LINQ
            ' then keeps the first one whose Code equals the numeric job reference.
            Dim typM3Mapper As ManageParameters.cls_Param = GetParamList_Condition(typConnection, "JOB_REFERENCE_MAPPING",
                               "NumField1 = " & typConsignment.DebtorID _
                                ).Where(Function(a) a.Code = lJaggaerReference).FirstOrDefault
            If typM3Mapper Is Nothing Then
                PopulateTransportMode(typConsignment, lTransportModeID, typConnection)
            Else
                ' NumField2 of the matched mapping is converted to Long and used in place of the
                ' caller's lTransportModeID.
                PopulateTransportMode(typConsignment, CLng(typM3Mapper.NumField2), typConnection)
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                ex, vbCritical)
            Return False
        End Try
    End Function
End Class
