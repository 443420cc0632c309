''' <summary>
''' Converts rows of the TMS_OdometerReading table into cls_TMS_OdometerReading objects and saves
''' them back, building SQL text that runs through the connection's dbcConnector. Insert and update
''' first look up the fleet's nearest confirmed readings before and after the new read date. The
''' reading is marked unconfirmed if its actual km falls below the earlier reading or above the
''' later one. A confirmed reading also appends a conditional batch that refreshes fleet and tyre
''' figures when it equals the fleet's highest confirmed value. After an update that owns its
''' transaction, RefreshConfirmedFlag re-saves every later reading of the fleet inside that same
''' transaction, so their flags are checked again against the changed value.
''' </summary>
Public Class clsOdometerReading
    ''' <summary>
    ''' Copies row lRow of the first table into a new object. On an empty dataset or a connector
    ''' error, the object keeps its defaults, and callers treat an ID that is not above zero as "no
    ''' row found". Only ReadDate and DateEntered are tested for DBNull. The other columns are
    ''' assigned directly, so a null in any of them raises an exception that the Catch reports,
    ''' leaving the fields set so far.
    ''' </summary>
    Public Shared Function Populate_TMS_OdometerReading(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_OdometerReading
        Dim typData As New cls_TMS_OdometerReading

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.[True]

                Case DBConnector.TrueFalseErrorType.[False]
                    Dim objRow As DataRow
                    ' lRow must be below the table's row count; a larger index throws, and the
                    ' Catch reports it.
                    objRow = dtsDataset.Tables(0).Rows(lRow)
                    typData.ID = objRow("ID")

                    typData.FleetID = objRow("FleetID")

                    ' When ReadDate is null, the object's default date is kept rather than
                    ' overwritten.
                    If Not IsDBNull(objRow("ReadDate")) Then
                        typData.ReadDate = objRow("ReadDate")
                    End If

                    typData.IndicatedOdomKms = objRow("IndicatedOdomKms")

                    typData.ActualOdomKms = objRow("ActualOdomKms")

                    typData.TypeID = objRow("TypeID")

                    If Not IsDBNull(objRow("DateEntered")) Then
                        typData.DateEntered = objRow("DateEntered")
                    End If

                    typData.Confirmed = objRow("Confirmed")

                    typData.ReferenceID = objRow("ReferenceID")

                Case DBConnector.TrueFalseErrorType.[Error]
                    ' Reports the exception the connector stored while testing the dataset, not
                    ' one raised here.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typData
    End Function

    ''' <summary>
    ''' Saves an existing reading after recomputing its Confirmed flag. With bDoNoCommit True, the
    ''' caller owns the transaction: no Begin, Commit, Rollback or RefreshConfirmedFlag happens
    ''' here, only ExecTransaction. Returns True only when every step it performs succeeds.
    ''' </summary>
    Public Shared Function UpdateTMS_OdometerReading(ByVal typTMS_OdometerReading As cls_TMS_OdometerReading, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNoCommit As Boolean = False) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            Dim clsThisFleetLast As cls_TMS_OdometerReading
            Dim clsThisFleetFirst As cls_TMS_OdometerReading
            Dim bSkipTyreUpdate As Boolean = False

            ' Reading types with NumField1 8 or 9 never push their value to the tyre odometers.
            Select Case clsParamVar.GetEnum(typConnection, "ODOMETER_READ_TYPE", typTMS_OdometerReading.TypeID, ManageParameters.ReturnTypes.NumField1, False)
                Case 8, 9
                    bSkipTyreUpdate = True
            End Select

            ' TOP 1 with a descending order picks the nearest earlier confirmed reading, and the
            ' ascending query below picks the nearest later one. Strict < and > leave out readings
            ' on the same date. "ID <>" keeps the row's own stored values out of the comparison.
            sWhere = " WHERE ReadDate < " & typConnection.dbcConnector.Date2SQL(typTMS_OdometerReading.ReadDate) & " AND Confirmed = " & DBConnector.YesNoType.Yes
            sWhere += " AND FleetID = " & CStr(typTMS_OdometerReading.FleetID) & " AND ID <> " & typTMS_OdometerReading.ID
            sWhere += " ORDER BY ReadDate DESC "
            sSQL = GetSQL_TMS_OdometerReading(sWhere, typConnection, True)
            clsThisFleetLast = clsOdometerReading.Populate_TMS_OdometerReading(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            sWhere = " WHERE ReadDate > " & typConnection.dbcConnector.Date2SQL(typTMS_OdometerReading.ReadDate) & " AND Confirmed = " & DBConnector.YesNoType.Yes
            sWhere += " AND FleetID = " & CStr(typTMS_OdometerReading.FleetID) & " AND ID <> " & typTMS_OdometerReading.ID
            sWhere += " ORDER BY ReadDate ASC "
            sSQL = GetSQL_TMS_OdometerReading(sWhere, typConnection, True)
            clsThisFleetFirst = clsOdometerReading.Populate_TMS_OdometerReading(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            ' The flag is reset to Yes on every call, so a reading that was unconfirmed can become
            ' confirmed again. Example: neighbours at 10,000 and 12,000 km; 11,000 stays
            ' confirmed, while 9,000 or 12,500 becomes No.
            typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.Yes
            ' An ID of 0 means no neighbour exists on that side, so that bound is not checked.
            If clsThisFleetLast.ID > 0 Then
                If typTMS_OdometerReading.ActualOdomKms < clsThisFleetLast.ActualOdomKms Then
                    typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.No
                End If
            End If
            If clsThisFleetFirst.ID > 0 Then
                If typTMS_OdometerReading.ActualOdomKms > clsThisFleetFirst.ActualOdomKms Then
                    typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.No
                End If
            End If

            sSQL = clsOdometerReading.GetSQL_Update_TMS_OdometerReading(typTMS_OdometerReading, typConnection)
            If typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.Yes Then
                ' The IF runs in the same batch, after the UPDATE, so MAX already includes this
                ' row. The block runs only when this reading is now the fleet's highest confirmed
                ' value. Example: if another confirmed reading has 15,000 and this one has 14,000,
                ' the fleet and tyre updates are skipped.
                sSQL += "IF (SELECT MAX(ActualOdomKms) FROM TMS_OdometerReading WHERE FleetID = "
                sSQL += CStr(typTMS_OdometerReading.FleetID)
                sSQL += " AND CONFIRMED = 1) = " & CStr(typTMS_OdometerReading.ActualOdomKms)
                sSQL += " BEGIN"
                sSQL += clsFleet.GetSQL_UpdateFleetOdo(typTMS_OdometerReading, typConnection)
                sSQL += clsFleet.GetSQL_Update_FleetAverageKM(typTMS_OdometerReading.FleetID, typConnection) & vbNewLine
                If bSkipTyreUpdate = False Then
                    sSQL += clsTyre.GetSQL_Update_Odometer(typTMS_OdometerReading, typConnection) & vbNewLine
                End If
                sSQL += " END" & vbNewLine
                ' This sits outside the BEGIN/END block, so any confirmed reading whose type
                ' has NumField1 3 refreshes the fleet km-per-litre, even if it is not the
                ' highest.
                If typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.Yes Then
                    If typTMS_OdometerReading.TypeID = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", 3, ManageParameters.ReturnTypes.NumField1, False) Then
                        sSQL += clsFleet.GetSQL_Update_FleetAverageKMPerLitre(typTMS_OdometerReading.FleetID, typConnection) & vbNewLine
                    End If
                End If
            End If

            ' The order is begin, execute, re-flag later readings, commit. RefreshConfirmedFlag
            ' must run after the update is executed, so later readings are compared with this
            ' reading's new values, and before the commit, so everything succeeds or rolls back
            ' together.
            If Not bDoNoCommit Then
                bResult = typConnection.dbcConnector.BeginTransaction
            Else
                ' Nothing is begun here, so True just lets the SQL run inside the caller's open
                ' transaction.
                bResult = True
            End If
            If bResult Then
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bResult And Not bDoNoCommit Then
                bResult = RefreshConfirmedFlag(typTMS_OdometerReading, typConnection)
            End If
            If bResult And Not bDoNoCommit Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If
            ' A failure is rolled back and reported only when this call owns the transaction. With
            ' bDoNoCommit, the False simply returns to the caller, and RefreshConfirmedFlag stops
            ' its loop on it.
            If Not bResult Then
                If Not bDoNoCommit Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            If Not bDoNoCommit Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Creates or updates the single odometer reading tied to a manifest. It takes its km from the
    ''' manifest's start or finish odometer and applies the fleet offset, then hands off to
    ''' InsertTMS_OdometerReading or UpdateTMS_OdometerReading, which commit on their own.
    ''' </summary>
    Public Shared Function UpdateTMS_OdometerReading_FromManifest(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean

        bResult = False
        Try
            Dim lFleetID As Long
            Dim clsFleet As New cls_Fleet
            Dim iOffset As Integer
            Dim typOdometerReading As cls_TMS_OdometerReading
            Dim lType As Long

            lFleetID = 0
            iOffset = 0
            ' The fleet is the manifest's FleetID, or, when that is 0, the first ManifestFleet
            ' entry. lFleetID is only used for the offset lookup; .FleetID below repeats the same
            ' fallback.
            lFleetID = typManifest.FleetID
            If lFleetID = 0 Then
                If typManifest.ManifestFleet.Count > 0 Then
                    lFleetID = typManifest.ManifestFleet.Item(0).FleetID
                End If
            End If

            typOdometerReading = New cls_TMS_OdometerReading
            lType = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", 4, ManageParameters.ReturnTypes.NumField1, False)
            ' Each manifest has at most one reading, keyed by ReferenceID and the NumField1-4
            ' type. Repeat calls therefore update that reading rather than adding another. When
            ' none exists, the returned object has ID 0.
            typOdometerReading = clsOdometerReading.GetTMS_OdometerReading("WHERE ReferenceID = " & typManifest.ID & " AND TypeID = " & lType, typConnection)
            With typOdometerReading
                .TypeID = lType
                .ReferenceID = typManifest.ID
                .FleetID = typManifest.FleetID
                If .FleetID = 0 Then
                    If typManifest.ManifestFleet.Count > 0 Then
                        .FleetID = typManifest.ManifestFleet.Item(0).FleetID
                    End If
                End If
                ' The read date defaults to the estimated start, and an actual start later than
                ' the cutoff replaces it. When a finish odometer is present, it replaces the start
                ' odometer, and the estimated and then the actual finish dates take precedence in
                ' the same way.
                .ReadDate = typManifest.EstStartDateTime.Date
                If typManifest.ActStartDateTime > CDate("2000/01/01") Then
                    .ReadDate = typManifest.ActStartDateTime.Date
                End If
                ' Example: StartOdometer 50,000 and FinishOdometer 50,400 give an indicated
                ' 50,400, dated from the finish dates.
                .IndicatedOdomKms = typManifest.StartOdometer
                .ActualOdomKms = 0
                If typManifest.FinishOdometer > 0 Then
                    .IndicatedOdomKms = typManifest.FinishOdometer
                    If typManifest.EstFinishDateTime > CDate("2000/01/01") Then
                        .ReadDate = typManifest.EstFinishDateTime.Date
                    End If
                    If typManifest.ActFinishDateTime > CDate("2000/01/01") Then
                        .ReadDate = typManifest.ActFinishDateTime.Date
                    End If
                End If
                clsOdometer.GetOffset(lFleetID, .ReadDate, iOffset, typConnection)
                ' Actual km is indicated km plus the offset for the fleet on the read date.
                ' Example: indicated 50,400 with an offset of 1,200 gives 51,600.
                .ActualOdomKms = .IndicatedOdomKms + iOffset
            End With

            ' A new reading with zero indicated km is not written and still counts as success. An
            ' existing reading is always updated, even at zero.
            If typOdometerReading.ID = 0 Then
                If typOdometerReading.IndicatedOdomKms = 0 Then
                    Return True
                Else
                    ' DateEntered is stamped only on insert; an update keeps the value loaded from
                    ' the row.
                    typOdometerReading.DateEntered = Now
                    bResult = InsertTMS_OdometerReading(typOdometerReading, typConnection, False, False)
                End If
            Else
                bResult = UpdateTMS_OdometerReading(typOdometerReading, typConnection, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Re-saves every later reading of the same fleet, confirmed or not, with bDoNoCommit True, so
    ''' each one recomputes its flag and conditional fleet updates inside the transaction the caller
    ''' already began. An empty result leaves the loop unused and returns True. A connector error or
    ''' any failed save returns False.
    ''' </summary>
    Public Shared Function RefreshConfirmedFlag(ByVal typOdometerReading As cls_TMS_OdometerReading, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean

        bResult = True
        Try
            Dim sSQL As String = ""
            Dim dtsReadings As DataSet

            ' Without TOP 1 this returns all matching rows. Ascending date order means each
            ' reading is re-flagged after the earlier ones it is compared with.
            sSQL = clsOdometerReading.GetSQL_TMS_OdometerReading(" WHERE ReadDate > " & typConnection.dbcConnector.Date2SQL(typOdometerReading.ReadDate) & " AND FleetID = " & CStr(typOdometerReading.FleetID) & " AND ID <> " & typOdometerReading.ID & " ORDER BY ReadDate ASC ", typConnection, False)
            dtsReadings = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsReadings) = DBConnector.TrueFalseErrorType.[Error] Then
                Return False
            Else
                For lCount As Integer = 0 To dtsReadings.Tables(0).Rows.Count - 1
                    ' Each row index is turned into its own object before the save. The nested
                    ' save skips RefreshConfirmedFlag, because bDoNoCommit is True, so this does
                    ' not recurse.
                    bResult = clsOdometerReading.UpdateTMS_OdometerReading(clsOdometerReading.Populate_TMS_OdometerReading(dtsReadings, typConnection, lCount), typConnection, True)
                    If bResult = False Then
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Inserts a new reading with the same neighbour check as the update, but without the ID
    ''' exclusion, since the row does not exist yet. bFromTyreMovement suppresses the tyre odometer
    ''' update. bDoNoCommit True executes inside the caller's transaction; otherwise
    ''' CompleteTransaction handles it. Later readings are not re-flagged here.
    ''' </summary>
    Public Shared Function InsertTMS_OdometerReading(ByVal typTMS_OdometerReading As cls_TMS_OdometerReading, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNoCommit As Boolean = False, Optional ByVal bFromTyreMovement As Boolean = False) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            Dim clsThisFleetLast As cls_TMS_OdometerReading
            Dim clsThisFleetFirst As cls_TMS_OdometerReading

            sWhere = " WHERE ReadDate < " & typConnection.dbcConnector.Date2SQL(typTMS_OdometerReading.ReadDate) & " AND Confirmed = " & DBConnector.YesNoType.Yes
            sWhere += " AND FleetID = " & CStr(typTMS_OdometerReading.FleetID)
            sWhere += " ORDER BY ReadDate DESC "
            sSQL = clsOdometerReading.GetSQL_TMS_OdometerReading(sWhere, typConnection, True)
            clsThisFleetLast = clsOdometerReading.Populate_TMS_OdometerReading(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            sWhere = " WHERE ReadDate > " & typConnection.dbcConnector.Date2SQL(typTMS_OdometerReading.ReadDate) & " AND Confirmed = " & DBConnector.YesNoType.Yes
            sWhere += " AND FleetID = " & CStr(typTMS_OdometerReading.FleetID)
            sWhere += " ORDER BY ReadDate ASC "
            sSQL = clsOdometerReading.GetSQL_TMS_OdometerReading(sWhere, typConnection, True)
            clsThisFleetFirst = clsOdometerReading.Populate_TMS_OdometerReading(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.Yes
            If clsThisFleetLast.ID > 0 Then
                If typTMS_OdometerReading.ActualOdomKms < clsThisFleetLast.ActualOdomKms Then
                    typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.No
                End If
            End If
            If clsThisFleetFirst.ID > 0 Then
                If typTMS_OdometerReading.ActualOdomKms > clsThisFleetFirst.ActualOdomKms Then
                    typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.No
                End If
            End If

            ' The IF block that follows runs after the INSERT in the same batch, so the MAX
            ' already counts the new row.
            sSQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typTMS_OdometerReading, typConnection)
            If typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.Yes Then
                sSQL += "IF (SELECT MAX(ActualOdomKms) FROM TMS_OdometerReading WHERE FleetID = "
                sSQL += CStr(typTMS_OdometerReading.FleetID)
                sSQL += " AND CONFIRMED = 1) = " & CStr(typTMS_OdometerReading.ActualOdomKms)
                sSQL += " BEGIN"
                sSQL += clsFleet.GetSQL_UpdateFleetOdo(typTMS_OdometerReading, typConnection) & vbNewLine
                sSQL += clsFleet.GetSQL_Update_FleetAverageKM(typTMS_OdometerReading.FleetID, typConnection) & vbNewLine
                If Not bFromTyreMovement Then
                    sSQL += clsTyre.GetSQL_Update_Odometer(typTMS_OdometerReading, typConnection) & vbNewLine
                End If
                sSQL += " END"
                If typTMS_OdometerReading.Confirmed = DBConnector.YesNoType.Yes Then
                    If typTMS_OdometerReading.TypeID = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", 3, ManageParameters.ReturnTypes.NumField1, False) Then
                        sSQL += clsFleet.GetSQL_Update_FleetAverageKMPerLitre(typTMS_OdometerReading.FleetID, typConnection) & vbNewLine
                    End If
                End If
            End If

            ' With bDoNoCommit, only ExecTransaction runs, so the caller must have a transaction
            ' open and must commit or roll it back.
            If Not bDoNoCommit Then
                bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            Else
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text. When _ReferenceIDSQL is not empty, it is placed verbatim as the
    ''' ReferenceID value expression instead of the numeric ReferenceID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_OdometerReading(ByVal typTMS_OdometerReading As cls_TMS_OdometerReading, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_OdometerReading
                sSQL = " INSERT INTO [TMS_OdometerReading] "
                sSQL += " ( "
                sSQL += "  [FleetID] "
                sSQL += ", [ReadDate] "
                sSQL += ", [IndicatedOdomKms] "
                sSQL += ", [ActualOdomKms] "
                sSQL += ", [TypeID] "
                sSQL += ", [DateEntered] "
                sSQL += ", [Confirmed] "
                sSQL += ", [ReferenceID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & CStr(.FleetID)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ReadDate)
                sSQL += ", " & CStr(.IndicatedOdomKms)
                sSQL += ", " & CStr(.ActualOdomKms)
                sSQL += ", " & CStr(.TypeID)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSQL += ", " & CStr(.Confirmed)
                If ._ReferenceIDSQL.Length > 0 Then
                    sSQL += ", " & ._ReferenceIDSQL
                Else
                    sSQL += ", " & CStr(.ReferenceID)
                End If
                sSQL += " ) "
            End With

        Catch ex As Exception
            ' On failure, this returns a call to LogCriticalError with the method name, so the
            ' batch that appends this text logs the error instead of running a partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column of the row with the given ID. Unlike the
    ''' insert, ReferenceID is always written as the numeric property.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_OdometerReading(ByVal typTMS_OdometerReading As cls_TMS_OdometerReading, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_OdometerReading
                sSQL = " UPDATE [TMS_OdometerReading] "
                sSQL += " SET "
                sSQL += " [FleetID] = " & CStr(.FleetID) & ", "
                sSQL += " [ReadDate] = " & typConnection.dbcConnector.Date2SQL(.ReadDate) & ", "
                sSQL += " [IndicatedOdomKms] = " & CStr(.IndicatedOdomKms) & ", "
                sSQL += " [ActualOdomKms] = " & CStr(.ActualOdomKms) & ", "
                sSQL += " [TypeID] = " & CStr(.TypeID) & ", "
                sSQL += " [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered) & ", "
                sSQL += " [Confirmed] = " & CStr(.Confirmed) & ", "
                sSQL += " [ReferenceID] = " & CStr(.ReferenceID) & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim, so it must begin with a space and may include WHERE and
    ''' ORDER BY. With bTopRows, only the first row of that order is returned, which is how the
    ''' neighbour lookups get the nearest reading.
    ''' </summary>
    Public Shared Function GetSQL_TMS_OdometerReading(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional ByVal bTopRows As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            If bTopRows Then
                sSQL += " TOP 1 "
            End If
            sSQL += "  [ID] "
            sSQL += ", [FleetID] "
            sSQL += ", [ReadDate] "
            sSQL += ", [IndicatedOdomKms] "
            sSQL += ", [ActualOdomKms] "
            sSQL += ", [TypeID] "
            sSQL += ", [DateEntered] "
            sSQL += ", [Confirmed] "
            sSQL += ", [ReferenceID] "
            sSQL += " FROM [TMS_OdometerReading] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up a reading by its ID through the clause overload. A missing ID returns an object
    ''' whose ID is not above zero.
    ''' </summary>
    Public Shared Function GetTMS_OdometerReading(ByVal lTMS_OdometerReadingID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_OdometerReading
        Dim typOdometerReading As New cls_TMS_OdometerReading

        Try
            typOdometerReading = GetTMS_OdometerReading(" WHERE [ID] = " & CStr(lTMS_OdometerReadingID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typOdometerReading
    End Function

    ''' <summary>
    ''' Only the first returned row is used. When several rows match and no ORDER BY is given, which
    ''' one is returned depends on the database.
    ''' </summary>
    Public Shared Function GetTMS_OdometerReading(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_OdometerReading
        Dim typOdometerReading As New cls_TMS_OdometerReading

        Try
            Dim sSQL As String = ""
            sSQL = clsOdometerReading.GetSQL_TMS_OdometerReading(sSearchClause, typConnection, False)
            typOdometerReading = clsOdometerReading.Populate_TMS_OdometerReading(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typOdometerReading
    End Function
End Class
