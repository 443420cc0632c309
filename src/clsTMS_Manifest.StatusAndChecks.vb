' Shared manifest helpers that build SQL text by concatenation and run it through the connection's
' DB connector. They attach tracking lines to a manifest, detach them, read and write the manifest
' status, the last-updated stamp and the bulk slip flag, and run read-only checks for dangerous
' goods, cancellation, record locks and sub-manifests. The write methods share one shape: build
' the SQL, skip execution when it is empty, then run it either through the connector's
' ExecTransaction (when bUseExternalTxn is set) or through clsCommonFunctions.CompleteTransaction.
' Reads call GetDataSet and branch on the three-way DatasetIsEmpty result (Error, True for no
' rows, False for rows found). Exceptions and database errors go to chlHandler.Err_Handler, and
' the caller gets False, 0, "" or an empty collection instead.
Imports CentralHandlerLibrary
Imports ICS_Enums.clsEnumVars
Imports ICS_Enums.clsTMSEnumVars

Imports icsSync.clsSyncSharedVars

Imports Pricing.clsPricingEnumVars
Imports Pricing.clsPricingVars
Imports AdvancedTextBox
Imports AdvancedTextBox.clsTextBox_SharedVars

Imports DBConnector.clsDBConnector_SharedVars
Imports DBConnector.clsDBConnector_SharedVars.e_DBRelationshipTypes

Imports CommonLibrary.clsCommonFunctions
Imports CommonLibrary.clsCommonLibraryEnumVars

Partial Public Class clsTMS_Manifest
    Implements iGetDetails

#Region "SetConsignmentToManifest"

    ''' <summary>
    ''' Returns True only when GetSQL_SetConsignmentToManifest yields non-empty SQL and the chosen
    ''' execution path reports success. The trailing "" is passed straight through to that builder.
    ''' With bUseExternalTxn the statement goes to the connector's ExecTransaction, so the caller
    ''' decides when to commit. Without it, CompleteTransaction runs the statement on its own.
    ''' </summary>
    Public Shared Function SetConsignmentToManifest(ByVal iStartOrderPosition As Integer, ByVal lstTrackingID As List(Of Int64), _
                                                   ByVal lManifestID As Int64, ByVal lManifestFleetID As Int64, _
                                                   ByVal eManifestType As e_ManifestType, ByVal typTrackingParams As clsTrackingParams, _
                                                   ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal bUseExternalTxn As Boolean = False, _
                                                   Optional ByVal lLocalManifestCalculationMethodID As Int64 = 0, _
                                                   Optional ByVal bAddToDeliveryRuns As Boolean = False, _
                                                   Optional ByVal bPreventAddToNonSchedRuns As Boolean = False) As Boolean
        Dim bComplete As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SetConsignmentToManifest(iStartOrderPosition, lstTrackingID, lManifestID, _
                                                        lManifestFleetID, eManifestType, typTrackingParams, _
                                                        typConnection, lLocalManifestCalculationMethodID, _
                                                        bAddToDeliveryRuns, bPreventAddToNonSchedRuns, "")

            ' An empty string from the builder means there is nothing to run. Leaving the Try here
            ' keeps bComplete at False.
            If sSQL = "" Then Exit Try

            If bUseExternalTxn Then
                bComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bComplete = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bComplete
    End Function

#End Region

#Region "Remove Tracking ID From Manifest Detail Line"

    ''' <summary>
    ''' Prepends an UPDATE that stamps LastUpdated and UpdatedByID on every manifest holding the
    ''' line. The removal SQL is appended after it, so both travel in one batch. The stamp comes
    ''' first so its join reads TMS_ManifestLine as it stands before any of the appended statements
    ''' run.
    ''' </summary>
    Public Shared Function RemoveTrackingFromManifest(ByVal lTrackingID As Int64, _
                                                   ByVal lManifestFleetID As Int64, _
                                                   ByVal eManifestType As e_ManifestType, _
                                                   ByVal typTrackingParams As clsTrackingParams, _
                                                   ByVal lManifestID As Int64, _
                                                   ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal bUseExternalTxn As Boolean = False) As Boolean
        Dim bComplete As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = "Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID
            sSQL &= " FROM TMS_Manifest " & vbNewLine
            ' The tracking ID is matched against TMS_ManifestLine.ID. For example, 5012 gives
            ' "WHERE ID IN (5012)". DISTINCT yields one row per manifest, so each manifest is
            ' stamped once even if several lines match.
            sSQL &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & lTrackingID & ")" & vbNewLine
            sSQL &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine

            sSQL &= GetSQL_RemoveTrackingFromManifest(lTrackingID, lManifestFleetID, eManifestType, typTrackingParams, lManifestID, _
                                                          typConnection)

            If sSQL = "" Then Exit Try

            If bUseExternalTxn Then
                bComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bComplete = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bComplete
    End Function

#Region "Common sub routine to use either in Manifest Mngr or in Depot Consignment Import"

    ''' <summary>
    ''' Has the same stamp-then-remove batch as RemoveTrackingFromManifest. The removal part comes
    ''' from GetSQL_RemoveActiveTrackingFromManifest, which takes no manifest ID.
    ''' </summary>
    Public Shared Function RemoveActiveTrackingFromManifest(ByVal lTrackingID As Int64, _
                                                   ByVal lManifestFleetID As Int64, _
                                                   ByVal eManifestType As e_ManifestType, _
                                                   ByVal typTrackingParams As clsTrackingParams, _
                                                   ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal bUseExternalTxn As Boolean = False) As Boolean
        Dim bComplete As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = "Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID
            sSQL &= " FROM TMS_Manifest " & vbNewLine
            sSQL &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & lTrackingID & ")" & vbNewLine
            sSQL &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine

            sSQL &= GetSQL_RemoveActiveTrackingFromManifest(lTrackingID, lManifestFleetID, eManifestType, typTrackingParams, _
                                                          typConnection)

            If sSQL = "" Then Exit Try

            If bUseExternalTxn Then
                bComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bComplete = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bComplete
    End Function

#End Region

    ''' <summary>
    ''' Works on a list of manifest line IDs and stamps every manifest that owns any of them,
    ''' whatever the line status. The same list goes to the removal builder.
    ''' </summary>
    Public Shared Function RemoveAnyStatusTrackingFromManifest(ByVal lstManifestLineID As List(Of Int64), _
                                                   ByVal lManifestFleetID As Int64, _
                                                   ByVal typTrackingParams As clsTrackingParams, _
                                                   ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal bUseExternalTxn As Boolean = False) As Boolean
        Dim bComplete As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sManifestLineIDs As String = ""
            ' String.Join turns the list into the IN clause text. For example, {101, 102} becomes
            ' "101,102", which gives "ID IN (101,102)".
            sManifestLineIDs = String.Join(",", lstManifestLineID)

            sSQL = "Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID
            sSQL &= " FROM TMS_Manifest " & vbNewLine
            sSQL &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & sManifestLineIDs & ")" & vbNewLine
            sSQL &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine

            sSQL &= GetSQL_RemoveAnyStatusTrackingFromManifest(lstManifestLineID, lManifestFleetID, typTrackingParams, typConnection)

            If sSQL = "" Then Exit Try

            If bUseExternalTxn Then
                bComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bComplete = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return bComplete
    End Function

#End Region

#Region "Get/Set Manifest Status"

    ''' <summary>
    ''' Maps the enum value to the ID of its row in the MANIFEST_STATUS parameter group through
    ''' prmParameters.GetParamID. That stored row ID, not the enum value, is what
    ''' TMS_Manifest.StatusID holds. lStatusID only serves as the 0 returned after an exception.
    ''' </summary>
    Public Shared Function GetManifestStatusID(ByVal eManifestStatus As e_ManifestStatus, _
                                               ByVal typConnection As clsConnectionVars) As Int64
        Dim lStatusID As Int64 = 0

        Try
            Return typConnection.prmParameters.GetParamID("MANIFEST_STATUS", 5, eManifestStatus, 6)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return lStatusID
    End Function

    ''' <summary>
    ''' Returns the stored StatusID, which is a parameter row ID, and fills sManifestNo through
    ''' ByRef from the same row. It returns 0 when no row matches, on a database error or on an
    ''' exception. In those cases sManifestNo keeps whatever value the caller passed in.
    ''' </summary>
    Public Shared Function GetManifestStatus(ByVal lManifestID As Int64, ByRef sManifestNo As String, ByVal typConnection As clsConnectionVars) As Int64
        Try
            Dim sSQL As String = ""
            Dim dsTemp As DataSet

            sSQL = "SELECT StatusID, ManifestNumber FROM TMS_Manifest WHERE ID = " & lManifestID

            dsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A database error falls out of the Select after logging, and the final Return 0
            ' supplies the result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                            typConnection.dbcConnector.GetErrorException)
                Case DBConnector.TrueFalseErrorType.False
                    sManifestNo = dsTemp.Tables(0).Rows(0)("ManifestNumber").ToString()
                    Return CLng(dsTemp.Tables(0).Rows(0)("StatusID"))
                Case Else
                    'No records
                    Return 0
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Converts the enum to its parameter row ID, then writes it together with the last-updated
    ''' stamp in a single UPDATE. Unlike the tracking methods, this always commits on its own
    ''' through CompleteTransaction. It has no external-transaction option.
    ''' </summary>
    Public Shared Function SetManifestStatus(ByVal lManifestID As Int64, _
                                       ByVal eManifestStatus As e_ManifestStatus, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal lUserID As Int64 = 0) As Boolean
        Dim bComplete As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_Manifest] SET " & vbNewLine

            ' The status lookup runs as a separate query before this statement is executed.
            sSQL &= "    [StatusID] = " & GetManifestStatusID(eManifestStatus, typConnection)

            sSQL &= ",    [LastUpdated] = getdate() "
            ' A zero user ID falls back to the logged-in user, as in GetSQLManifest_SetLastUpdated.
            If lUserID = 0 Then lUserID = typConnection.chlHandler.UserID
            sSQL &= ",    [UpdatedByID] = " & lUserID

            sSQL &= " WHERE " & vbNewLine

            sSQL &= "   [ID] = " & lManifestID & vbNewLine

            bComplete = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bComplete
    End Function

    ''' <summary>
    ''' Only returns the statement text, so callers can append it to a larger batch inside their own
    ''' transaction. For example, manifest 42 and user 7 give "UPDATE [TMS_Manifest] SET
    ''' [LastUpdated] = getdate() , [UpdatedByID] = 7 WHERE [ID] = 42". It returns "" on an
    ''' exception, so a caller can test for that before appending.
    ''' </summary>
    Public Shared Function GetSQLManifest_SetLastUpdated(ByVal lManifestID As Int64, _
                                                           ByVal typConnection As clsConnectionVars, _
                                                           Optional ByVal lUserID As Int64 = 0) As String
        Try
            Dim sSQL As String
            ' A zero user ID means the logged-in user of the handler.
            If lUserID = 0 Then lUserID = typConnection.chlHandler.UserID

            sSQL = " UPDATE [TMS_Manifest] SET " & vbNewLine
            sSQL &= " [LastUpdated] = getdate() "
            sSQL &= ", [UpdatedByID] = " & lUserID
            sSQL &= " WHERE " & " [ID] = " & lManifestID & vbNewLine

            Return sSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Writes the integer value of the YesNoType enum into BulkSlipPrintNeededFlag. Since the
    ''' default is No, a call without a flag clears it. It runs through ExecSQL directly rather than
    ''' either transaction path, and returns False on an exception.
    ''' </summary>
    Public Shared Function SetManifestBulkSlipFlag(ByVal lManifestID As Int64,
                                           ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal Flag As DBConnector.YesNoType = DBConnector.YesNoType.No) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "UPDATE TMS_Manifest" _
                & " SET BulkSlipPrintNeededFlag = " & CInt(Flag) _
                & " WHERE ID = " & lManifestID

            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return False
        End Try

    End Function

#End Region

#Region "Build SQL"

    ''' <summary>
    ''' Returns the next number from clsCommonFunctions.GenerateNumber for the "MANIFEST" sequence,
    ''' not SQL. The prefix passed in is built from the manifest's depots. It returns "" on an
    ''' exception.
    ''' </summary>
    Private Shared Function GetSQL_ManifestNo(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim sPrefix As String = ""

            With typManifest
                ' A manifest whose from and to depots are the same gets "L" after the depot
                ' letter. For example, from-depot code "syd" gives "SL" for a same-depot manifest
                ' and "S" otherwise. An empty code yields just "L" or "".
                If .FromDepotID = .ToDepotID Then
                    sPrefix = Left(._FromDepotCode, 1).ToUpper & "L"
                Else
                    sPrefix = Left(._FromDepotCode, 1).ToUpper
                End If

                sSQL = clsCommonFunctions.GenerateNumber(typConnection, "MANIFEST", sPrefix)

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

#End Region

#Region "GetDetails"

    ''' <summary>
    ''' Lookup for iGetDetails, by manifest ID or by manifest number. It returns True and fills lID,
    ''' sCode and a blank sDescription only when exactly one row matches. It returns False for no
    ''' rows, for several rows and on errors.
    ''' </summary>
    Public Overridable Function GetDetails(ByRef lID As Int64, _
                                        ByRef sCode As String, _
                                        ByRef sDescription As String, _
                                        ByVal sSearch1 As String, _
                                        ByVal sSearch2 As String, _
                                        ByVal eSearch As eSearchField, _
                                        ByVal chlHandler As Handler) As Boolean _
                                        Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dsTemp As DataSet
            ' TOP 2 is enough to tell a unique match from an ambiguous one without reading every
            ' match.
            sSQL &= " SELECT TOP 2"
            sSQL &= "  [TMS_Manifest].[ID] "
            sSQL &= ", [TMS_Manifest].ManifestNumber "
            sSQL &= " FROM [TMS_Manifest] "

            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [TMS_Manifest].[ID] = " & lID
            Else
                sSQL &= " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        ' The manifest number passes through Str2SQL before it goes into the
                        ' statement, while the numeric ID is appended as is.
                        sSQL &= " ManifestNumber = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select

                If sSearch2 <> vbNullString Then

                    ' Only the value e_ManifestLocal.LocalFlag limits the search to same-depot
                    ' manifests. Any other non-empty sSearch2 limits it to manifests between
                    ' different depots. This is the same local rule that GetSQL_ManifestNo uses
                    ' for its "L" prefix.
                    If sSearch2 = e_ManifestLocal.LocalFlag Then
                        sSQL &= " AND TMS_Manifest.FromDepotID = TMS_Manifest.ToDepotID "
                    Else
                        sSQL &= " AND TMS_Manifest.FromDepotID <> TMS_Manifest.ToDepotID "
                    End If

                End If


            End If

            dsTemp = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' With two rows the ByRef arguments are left untouched, so the caller still
                    ' holds its own search values.
                    If dsTemp.Tables(0).Rows.Count > 1 Then
                        'more than 1 found display selection
                        Return False
                    Else
                        sCode = dsTemp.Tables(0).Rows(0)("ManifestNumber").ToString()
                        sDescription = ""
                        lID = CLng(dsTemp.Tables(0).Rows(0)("ID"))
                        Return True
                    End If

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return False

    End Function

#End Region

#Region "Manifest Data Functions"

    ''' <summary>
    ''' Returns True when at least one manifest line carries goods with a dangerous-goods weight
    ''' above zero. TOP 1 is used because only existence matters. It returns False for no match, on
    ''' a database error and on an exception.
    ''' </summary>
    Public Shared Function GetManifest_AnyDangerousGoods(ByVal lManifestID As Int64, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dsTemp As DataSet

            sSQL = "SELECT TOP 1 TRK.ID " & vbNewLine
            sSQL &= "FROM TMS_ManifestLine AS TRK " & vbNewLine
            ' Lines with CNItemLineID = 0 cover a whole consignment and join to every line of it.
            ' Item-level lines get NULL here and are checked through TMS_CNItemLine instead. That
            ' is why the filter tests ConLine.ID IS NOT NULL before looking at its weight.
            sSQL &= "LEFT JOIN TMS_ConsignmentLine AS ConLine ON ConLine.ConsignmentID = TRK.ConsignmentID AND TRK.CNItemLineID = 0 " & vbNewLine
            sSQL &= "LEFT JOIN Param AS P_ConFreightType ON P_ConFreightType.ID = ConLine.FreightTypeID " & vbNewLine
            sSQL &= "LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TRK.CNItemLineID " & vbNewLine
            sSQL &= "LEFT JOIN TMS_ConsignmentLine AS ItemConLine ON ItemConLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= "LEFT JOIN Param AS P_ItemFreightType ON P_ItemFreightType.ID = ItemConLine.FreightTypeID " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "   TRK.ManifestID  = " & lManifestID & vbNewLine
            ' For example, a whole-consignment line whose consignment has lines with DG weights 0
            ' and 12.5 matches through the 12.5 line, so the result is True.
            sSQL &= " AND ((ConLine.ID IS NOT NULL AND ConLine.DGWeightValue > 0) OR (TMS_CNItemLine.ID IS NOT NULL AND TMS_CNItemLine.DGWeightValue > 0)) " & vbNewLine

            dsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    'no any dangerous goods found
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    'there are some dangerous goods in this manifest
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return False

    End Function

#End Region

#Region "Can Manifest Be Cancelled"

    ''' <summary>
    ''' Delegates the decision to the database scalar function dbo.CanManifestBeCancelled and
    ''' converts its result with CBool. It returns False on a database error, on an empty result or
    ''' on an exception. A NULL result also ends in False, because CBool cannot convert DBNull and
    ''' the catch handles it.
    ''' </summary>
    Public Shared Function CanManifestBeCancelled(ByVal lManifestID As Int64, typConnection As clsConnectionVars) As Boolean
        Dim bIsPCW As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim dsTemp As DataSet

            sSQL = " SELECT dbo.CanManifestBeCancelled(" & lManifestID & ") As ReturnValue "

            With typConnection.dbcConnector

                dsTemp = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dsTemp)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.False
                        bIsPCW = CBool(dsTemp.Tables(0).Rows(0)("ReturnValue"))
                End Select

            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bIsPCW
    End Function

#End Region

#Region "Check Manifest Record Lock"

    ''' <summary>
    ''' Returns a Hashtable of record locks, keyed by RecordLock.ReferenceCode, with the locking
    ''' Username as each value. With bCheckSubManifestRecordLock set, it matches locks on manifests
    ''' whose ParentID is the given ID, so the parent's own lock is not included. Otherwise it
    ''' matches locks on the manifest itself. An empty table means no locks, a database error or an
    ''' exception.
    ''' </summary>
    Public Shared Function CheckManifestRecordLock(ByVal lManifestID As Int64, _
                                                   ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal bCheckSubManifestRecordLock As Boolean = False) As Hashtable

        Dim htManifestRecordLocks As New Hashtable()

        Try
            Dim sSQL As String = ""
            Dim htTemp As New Hashtable()

            sSQL &= " DECLARE @ManifestID AS BIGINT"
            sSQL &= " DECLARE @ReferenceTypeID_Manifest AS BIGINT"
            sSQL &= " DECLARE @CheckSubManifest AS INT"

            If bCheckSubManifestRecordLock = True Then
                sSQL &= " SET @CheckSubManifest = 1 "
            Else
                sSQL &= " SET @CheckSubManifest = 0 "
            End If

            sSQL &= " SET @ManifestID = " & lManifestID
            ' The lock type is resolved inside the batch from the RECORD_LOCK_TYPE parameter whose
            ' Numfield1 equals the Manifest lock enum. Only locks of that type are joined.
            sSQL &= " SET @ReferenceTypeID_Manifest = (SELECT ID FROM [Param] WHERE [Param] = " & typConnection.dbcConnector.Str2SQL("RECORD_LOCK_TYPE") & " AND Numfield1 = " & Val(eRecordLockType.Manifest) & ")"
            sSQL &= " SELECT 	"
            sSQL &= " 	R.ReferenceCode"
            sSQL &= " 	, U.Username"
            sSQL &= " FROM "
            sSQL &= " 	TMS_Manifest M"
            sSQL &= " 	INNER JOIN RecordLock R ON "
            sSQL &= " 	("
            sSQL &= " 		R.RefTypeID = @ReferenceTypeID_Manifest"
            sSQL &= " 		AND @ManifestID ="
            ' The CASE picks which column is compared with @ManifestID: the parent link when
            ' checking sub-manifests, or the manifest's own ID.
            sSQL &= " 			CASE WHEN @CheckSubManifest = 1 THEN"
            sSQL &= " 				M.ParentID "
            sSQL &= " 			ELSE"
            sSQL &= " 				M.ID "
            sSQL &= " 			END "
            sSQL &= " 		AND M.ID = R.ReferenceID "
            sSQL &= " 	)"
            ' A LEFT JOIN keeps locks whose user row is missing. Their Username then comes through
            ' as "" after ToString.
            sSQL &= " 	LEFT JOIN [User] U ON R.UserID = U.ID"
            sSQL &= " ORDER BY "
            sSQL &= " 	R.ReferenceCode"


            With typConnection.dbcConnector
                Dim dsTemp As DataSet = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dsTemp)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                .GetErrorException, MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.True
                        'no record lock
                    Case DBConnector.TrueFalseErrorType.False

                        With dsTemp.Tables(0)
                            ' Assignment through the indexer overwrites any earlier entry, so a
                            ' repeated ReferenceCode keeps the username from its last row in
                            ' ReferenceCode order.
                            For iIndex As Integer = 0 To .Rows.Count - 1
                                'Add Tracking Record lock to hash table
                                htTemp(.Rows(iIndex)("ReferenceCode").ToString) = .Rows(iIndex)("Username").ToString
                            Next
                        End With

                End Select

            End With

            ' Results are copied only after the query and loop finish. An exception partway
            ' through therefore returns the original empty table, not a partial one.
            htManifestRecordLocks = htTemp

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return htManifestRecordLocks

    End Function

#End Region

#Region "Get All sub Manifest based on Parent ManifestID"

    ''' <summary>
    ''' The sub routine to query the database for sub manifests
    ''' against Parent Manifest ID. However, it will not retreive
    ''' the sub manifests that are already cancelled.
    ''' </summary>
    ''' <param name="lParentManifestID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSubManifest(ByVal lParentManifestID As Int64, typConnection As clsConnectionVars) As List(Of cls_TMS_Manifest)

        Dim lstSubManifest As New List(Of cls_TMS_Manifest)

        Try

            ' Parent IDs below 1 return an empty list without touching the database.
            If (lParentManifestID < 1) Then
                Return lstSubManifest
            End If

            Dim lstManifests As New List(Of cls_TMS_Manifest)
            Dim sSQL As String = ""
            Dim dsTemp As DataSet
            Dim row As Int32

            ' the where condition "StatusID <> ..." will exclude the Cancelled sub manifests
            sSQL = GetSQL_TMS_Manifest(" WHERE ParentID = " & lParentManifestID _
                                             & " AND StatusID <> " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ManageParameters.ReturnTypes.NumField1, False), typConnection)

            With typConnection.dbcConnector
                dsTemp = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dsTemp)

                    Case DBConnector.TrueFalseErrorType.False
                        Dim _Manifest As cls_TMS_Manifest
                        For row = 0 To dsTemp.Tables(0).Rows.Count - 1
                            _Manifest = Populate_TMS_Manifest(dsTemp, typConnection, row)
                            ' Rows that populate to a manifest without a positive ID are dropped.
                            If _Manifest.ID > 0 Then
                                lstManifests.Add(_Manifest)
                            End If
                        Next

                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException)
                        ' On a database error the empty list is returned, not any rows gathered so
                        ' far.
                        Return lstSubManifest
                End Select
            End With

            ' This line is reached both when sub-manifests were found and when none exist. In the
            ' second case the list is empty.
            lstSubManifest = lstManifests

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return lstSubManifest

    End Function   ' End of GetSubManifest

    ''' <summary>
    ''' The sub routine to return the manifest IDs that are 
    ''' not cancelled yet.
    ''' </summary>
    ''' <param name="lParentManifestID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNonCancelledSubManifestID(ByVal lParentManifestID As Int64, typConnection As clsConnectionVars) As List(Of Int64)

        ' Same cancelled-status filter as GetSubManifest, but it returns only IDs, in ascending
        ' order. There is no guard on the parent ID here, so values below 1 still run the query.
        Dim lstNonCancelledManifestID As New List(Of Int64)

        Try
            Dim lstNonCancelledManifestIDTemp As New List(Of Int64)
            Dim sSQL As String = ""
            Dim dsTemp As DataSet

            sSQL = "SELECT ID FROM TMS_Manifest "
            sSQL &= " WHERE  "
            sSQL &= " ParentID = " & lParentManifestID
            sSQL &= " AND StatusID <> " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ManageParameters.ReturnTypes.NumField1, False)
            sSQL &= " ORDER BY ID "

            With typConnection.dbcConnector
                dsTemp = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dsTemp)

                    Case DBConnector.TrueFalseErrorType.False
                        With dsTemp.Tables(0)
                            For row As Integer = 0 To .Rows.Count - 1
                                ' Each ID is read through its string form with Val and then
                                ' converted to Int64.
                                lstNonCancelledManifestIDTemp.Add(CLng(Val(.Rows(row)("ID").ToString())))
                            Next
                        End With

                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException)
                End Select
            End With

            ' A database error also reaches this line, with the temporary list still empty.
            lstNonCancelledManifestID = lstNonCancelledManifestIDTemp

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return lstNonCancelledManifestID

    End Function   ' End of GetNonCancelledSubManifestID


#End Region

End Class
