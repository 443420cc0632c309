' Reads, creates and updates vehicle records in the Fleet table. Each method builds SQL text, runs
' it through the connection's database connector and maps result rows onto cls_Fleet objects.
' Reads go through GetSQL_Fleet, which selects every column from Fleet left-joined to Fleet_ML for
' the current language, and then through Populate_FleetList, which copies each row into a new
' cls_Fleet. Writes are transactional: InsertFleet adds the fleet together with its first odometer
' and reading rows, and UpdateFleet picks one of two UPDATE statements by language before
' optionally calling clsFleet_ML. Most methods report exceptions to the connection's error handler
' and return a default instead of throwing, while GetDetails resolves a fleet for a search text
' box by ID, FleetNo or RegistrationNo.
Imports CentralHandlerLibrary
Imports DBConnector

Imports lantaviaCommonUserFunctions
Imports AdvancedTextBox
Imports ManageParameters

''' <summary>
''' Apart from GetDetails, which iGetDetails requires as an instance method, every member is Shared,
''' so an instance is only needed where a search control wants an iGetDetails object.
''' </summary>
Public Class clsFleet
    Implements iGetDetails

    ''' <summary>
    ''' Looks up one vehicle by primary key by turning the ID into a WHERE clause for the string
    ''' overload. Because lFleetID is a Long, the clause holds nothing but digits. The result is
    ''' whatever that overload returns: the first matching fleet with its status fields filled, an
    ''' empty cls_Fleet when no row matches, or Nothing when that overload caught an exception.
    ''' </summary>
    Public Shared Function GetFleet(ByVal lFleetID As Long, ByVal typConnection As clsConnectionVars) As cls_Fleet
        Dim typFleet As New cls_Fleet

        Try
            ' The condition names the plain ID column because GetSQL_Fleet wraps its query in a
            ' derived table, so no table prefix is needed to avoid ambiguity with Fleet_ML.
            typFleet = GetFleet(" WHERE ID = " & lFleetID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        ' The empty object created above is returned only if an exception is raised in this method
        ' itself; otherwise it has been replaced by the overload's result, which may be Nothing.
        Return typFleet
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the derived table alias [Fleet], so it must begin with
    ''' a space and WHERE, or be empty to match every fleet. It may refer to any selected column by
    ''' its plain name, for example " WHERE ID = 42". Only the first row is returned even when the
    ''' condition matches several, and its order is whatever the database yields, because no ORDER
    ''' BY is added unless the condition supplies one.
    ''' </summary>
    Public Shared Function GetFleet(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As cls_Fleet
        Try
            Dim sSQL As String = ""
            Dim lstcls_Fleet As List(Of cls_Fleet) = Nothing

            sSQL = GetSQL_Fleet(sCondition, typConnection)
            ' The dataset is passed straight into the mapper, which checks it for errors itself,
            ' so a failed query arrives here as an empty list rather than an exception.
            lstcls_Fleet = Populate_FleetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' An empty list also results when the read failed, because Populate_FleetList reports
            ' the error and returns no rows. Callers then get a blank cls_Fleet whose ID was never
            ' set from the database, and IsExist_Fleet relies on this by testing ID > 0.
            If lstcls_Fleet.Count > 0 Then
                ' Status code, description and numeric value are not columns of the query. They
                ' are looked up from the VEHICLE_STATUS parameter list here, and only for the
                ' single row returned, so lists from GetFleetList do not carry them.
                PopulateFleetStatus(lstcls_Fleet.Item(0), typConnection)
                Return lstcls_Fleet.Item(0)
            Else
                ' A fresh cls_Fleet rather than Nothing, so callers can read members of an
                ' unmatched result without a null check.
                Return New cls_Fleet
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        ' Reached only after a caught exception. A caller that reads members of the result without
        ' a null check can therefore fail here, even though an unmatched search does not.
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts the Fleet row, then a TMS_Odometer row and a TMS_OdometerReading row tied to the new
    ''' ID, all in one transaction. When bWithinTxn is True the caller owns the transaction: nothing
    ''' is begun, committed or rolled back here, and the caller must act on the returned flag. On
    ''' success typFleet.ID is set from the connector's identity, and for auto-numbered fleets
    ''' FleetNo is read back from the database.
    ''' </summary>
    Public Shared Function InsertFleet(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sSQL As String = ""
            Dim blnOK As Boolean
            ' Both child objects are built from the fleet's in-memory values before any SQL runs.
            ' Their FleetID is filled in only after the Fleet insert yields an identity.
            Dim typOdometer As cls_TMS_Odometer = PopulateOdometer(typFleet, typConnection)
            Dim typOdometerReading As cls_TMS_OdometerReading = PopulateOdometerReading(typFleet, typConnection)

            If Not bWithinTxn Then
                'We can initiate a transaction here because there is no possibility of nested transactions
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' For auto-numbered fleets the batch first declares @FleetNo and sets it from the SQL
            ' expression GenerateNumber returns for the FLEET sequence. The number is therefore
            ' computed by the server in the same batch and transaction as the INSERT, which refers
            ' to @FleetNo instead of a literal.
            If typFleet._AutoNumber Then
                sSQL &= " DECLARE @FleetNo AS nvarchar(20) "
                sSQL &= " SET @FleetNo = (" & clsCommonFunctions.GenerateNumber(typConnection,
                                                             "FLEET", "", "", False, "", 0, False) & ")"
            End If

            ' The INSERT is appended to sSQL rather than assigned to it, which keeps the DECLARE
            ' and SET prefix in the same batch. Assigning instead would leave @FleetNo undeclared
            ' whenever _AutoNumber is set.
            sSQL &= GetSQL_Insert_Fleet(typFleet, typConnection)
            ' Runs the batch inside whichever transaction is open on the connector, whether begun
            ' above or by the caller.
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                ' The order matters: both odometer rows need this ID as their FleetID, so they are
                ' built into SQL only after it is known.
                typFleet.ID = typConnection.dbcConnector.Identity()
                typOdometer.FleetID = typFleet.ID
                ' From here blnOK reflects the odometer insert. A False at any later step skips
                ' the remaining steps but still reaches the rollback decision below.
                sSQL = clsOdometer.GetSQL_Insert_TMS_Odometer(typOdometer, typConnection, "")
                blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Each step runs only if every earlier step succeeded, so the first failure leaves
            ' blnOK False through to the commit or rollback.
            If blnOK Then
                typOdometerReading.FleetID = typFleet.ID
                sSQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdometerReading, typConnection)
                blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            With typFleet
                ' FleetNo is read back only for auto-numbered fleets, since only then was the
                ' value produced by the server rather than held in the object. The read happens
                ' before the commit.
                If blnOK And ._AutoNumber Then
                    'Populate Auto Generated Fleet No
                    .FleetNo = GetFleetNo(.ID, typConnection)
                End If
            End With

            ' Commit and rollback happen only when this method began the transaction. Inside a
            ' caller's transaction a failure is signalled solely through the return value.
            If Not bWithinTxn Then
                'My commit or rollback
                If blnOK Then
                    'Any comments at this point should roll back?
                    blnOK = typConnection.dbcConnector.CommitTransaction()
                End If

                ' Covers both a failed step and a failed commit, and reports the connector's last
                ' stored error rather than an exception object.
                If Not blnOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                End If
            End If

            Return blnOK

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored FleetNo for one ID. It returns an empty string both when no row exists and
    ''' when the read errors (after reporting the error), so callers cannot tell the two apart by
    ''' the value alone.
    ''' </summary>
    Private Shared Function GetFleetNo(ByVal lFleetID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sFleetNo As String = ""

        Try
            Dim sSQL As String = ""
            Dim dstData As DataSet
            ' lFleetID is a Long, so the concatenated text is a plain number.
            sSQL = "SELECT [FleetNo] FROM [Fleet] WHERE [ID] = " & lFleetID

            With typConnection.dbcConnector
                dstData = .GetDataSet(sSQL)
                ' Used here as a three-way test: False means at least one row was returned, True
                ' means none, and Error means the query failed and the connector holds the error.
                Select Case .DatasetIsEmpty(dstData)
                    Case TrueFalseErrorType.False
                        ' Only the first row is read; ToString turns a null FleetNo into an empty
                        ' string.
                        sFleetNo = dstData.Tables(0).Rows(0)("FleetNo").ToString
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException(), vbCritical)
                    Case TrueFalseErrorType.True
                        sFleetNo = ""
                End Select
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sFleetNo
    End Function

    ''' <summary>
    ''' Runs the same query as GetFleet with a caller-supplied clause and returns every row. Status
    ''' code and description are not filled in, because PopulateFleetStatus is not called. If
    ''' mapping fails partway, the list holds the rows converted before the failure.
    ''' </summary>
    Public Shared Function GetFleetList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_Fleet)
        ' Starts as an empty list, so an exception raised before the mapper returns still gives
        ' callers an empty list rather than Nothing.
        Dim lstFleets As New Generic.List(Of cls_Fleet)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Fleet(sSearchClause, typConnection)
            lstFleets = Populate_FleetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return lstFleets

    End Function

    ''' <summary>
    ''' Builds the install record for a new vehicle. InstallOdomKms is the opening indicated reading
    ''' and Offset is actual minus indicated: opening actual 120500 and indicated 120000 give an
    ''' offset of 500, and indicated 121000 gives -500. InstallDate is today's local date. CInt
    ''' throws on overflow, in which case the handler is called and the partly filled object is
    ''' still returned.
    ''' </summary>
    Private Shared Function PopulateOdometer(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars) As cls_TMS_Odometer
        Dim typOdometer As New cls_TMS_Odometer
        Try
            ' The difference is rounded, not the two readings separately. If the readings carry
            ' fractions the offset can therefore differ from the difference of the rounded
            ' readings: actual 100.5 and indicated 99.5 give CInt(1.0) = 1, while rounding each
            ' first gives 100 - 100 = 0.
            Dim intOffset As Integer = CInt(typFleet.OpeningActualOdometer - typFleet.OpeningIndicatedOdometer)
            typOdometer.InstallOdomKms = CInt(typFleet.OpeningIndicatedOdometer)
            typOdometer.Offset = intOffset
            ' Today has no time part, so the install date carries no time of day.
            typOdometer.InstallDate = Today

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return typOdometer

    End Function

    ''' <summary>
    ''' Builds the first reading stored with a new vehicle from its current indicated and actual
    ''' odometer values and reading type, dated today, with ReferenceID 0. It is created as
    ''' confirmed, which matters because GetSQL_Update_FleetAverageKM only counts readings whose
    ''' Confirmed column is 1.
    ''' </summary>
    Public Shared Function PopulateOdometerReading(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars) As cls_TMS_OdometerReading
        Dim typOdometerReading As New cls_TMS_OdometerReading
        Try
            typOdometerReading.ReadDate = Today
            ' CInt rounds fractional kilometres to the nearest integer, with halves going to the
            ' even neighbour, so 100.5 becomes 100 and 101.5 becomes 102.
            typOdometerReading.IndicatedOdomKms = CInt(typFleet.OdometerIndicated)
            typOdometerReading.ActualOdomKms = CInt(typFleet.OdometerActual)
            typOdometerReading.TypeID = typFleet.OdometerReadingTypeID
            typOdometerReading.DateEntered = Today
            typOdometerReading.Confirmed = YesNoType.Yes
            ' A zero ReferenceID links the reading to no other record.
            ' GetSQL_Update_FleetAverageKMPerLitre matches readings to fuel transactions through
            ' this column, so this reading is never matched there.
            typOdometerReading.ReferenceID = 0

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return typOdometerReading

    End Function

    ''' <summary>
    ''' Duplicate check for FleetNo, returning True when another fleet holds sCode. Pass the
    ''' record's own ID as lExceptID when editing so it does not match itself; the default 0
    ''' excludes no row with a nonzero ID. The comparison runs against FleetNo as produced by the
    ''' field statement in GetSQL_Fleet for the current language, because the condition applies to
    ''' the derived table.
    ''' </summary>
    Public Shared Function IsExist_Fleet(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnOK As Boolean = False
        Try
            ' [Fleet].[ID] here refers to the outer derived table alias that GetSQL_Fleet defines,
            ' not to the base table.
            Dim typFleet As cls_Fleet = GetFleet(" WHERE [FleetNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [Fleet].[ID] <> " & lExceptID, typConnection)
            ' If the lookup caught an exception, GetFleet returned Nothing, reading ID throws, and
            ' the catch leaves the result False, so that outcome reads as no duplicate.
            If typFleet.ID > 0 Then blnOK = True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return blnOK
    End Function

    ''' <summary>
    ''' Duplicate check for a vehicle number within one fleet group, excluding the row with
    ''' lExceptID. Unlike IsExist_Fleet it queries the base Fleet table directly. A query error
    ''' returns True, so the caller is blocked as if a duplicate existed; an exception returns
    ''' False.
    ''' </summary>
    Public Shared Function IsExist_FleetVehicleNo(ByVal sVehicleNo As String, ByVal lFleetGroupID As Long, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Dim sSQL As String = ""
        Dim dstData As DataSet

        Try
            sSQL = "SELECT ID FROM Fleet WHERE [FleetVehicleNo] = " & typConnection.dbcConnector.Str2SQL(
                sVehicleNo)
            sSQL &= " AND [Fleet].[FleetGroupID] = " & lFleetGroupID
            sSQL &= "AND [Fleet].[ID] <> " & lExceptID
            dstData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Both Error and False return True; only a confirmed empty result returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Saves an edited fleet in a transaction it always begins itself; unlike InsertFleet it cannot
    ''' join a caller's transaction. When sysInfo.MultiLingualDisplayOnly is set or the current
    ''' language is the default, the full UPDATE writes FleetNo, AccessoryEquipment and
    ''' EngineModelSeries to Fleet itself. Otherwise the NonML UPDATE leaves those columns untouched
    ''' and clsFleet_ML.Update_Fleet_ML is called afterwards in the same transaction.
    ''' </summary>
    Public Shared Function UpdateFleet(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim blnOK As Boolean

            blnOK = typConnection.dbcConnector.BeginTransaction()
            ' If the transaction cannot be begun, nothing is reported to the handler here; the
            ' caller just receives False.
            If Not blnOK Then Return False

            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Default-language path: the base Fleet row holds the values for the
                ' language-dependent columns.
                sSQL = GetSQL_Update_Fleet(typFleet, typConnection)
            Else
                ' Non-default language: the base-table values of the language-dependent columns
                ' stay as they are.
                sSQL = GetSQL_Update_Fleet_NonML(typFleet, typConnection)
            End If

            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' This condition is the exact negation of the one that picked the statement, so
            ' Update_Fleet_ML runs exactly when the NonML statement was used. AndAlso skips it
            ' once the Fleet update has failed.
            If blnOK AndAlso (Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                blnOK = clsFleet_ML.Update_Fleet_ML(typFleet, typConnection)
            End If

            If blnOK Then
                'Any comments at this point should roll back?
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A failed Fleet update, a failed Update_Fleet_ML call or a failed commit all roll
            ' back the whole change.
            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

            Return blnOK

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            ' An exception after BeginTransaction goes straight here, so no commit or rollback is
            ' issued by this method.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the code, description and NumField1 of the VEHICLE_STATUS parameter whose ID is
    ''' FleetStatusID into the fleet's underscore-prefixed fields, which match no column in this
    ''' class's queries. If the lookup fails or gives no object, reading Code throws, the handler is
    ''' called, and fields not yet set keep their earlier values.
    ''' </summary>
    Public Shared Sub PopulateFleetStatus(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars)
        Try
            Dim typVehicleStatus As ManageParameters.cls_Param

            ' FleetStatusID must already be loaded, so this runs after the row has been mapped,
            ' never before.
            typVehicleStatus = typConnection.prmParameters.GetParamClass("VEHICLE_STATUS", typFleet.FleetStatusID)

            typFleet._FleetStatusCode = typVehicleStatus.Code
            typFleet._FleetStatusDescription = typVehicleStatus.Description
            typFleet._FleetStatusNumeric = typVehicleStatus.NumField1

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a dataset to one cls_Fleet by converting every row with Populate_FleetList and keeping
    ''' the first. Unlike GetFleet it does not fill the status fields. It returns an empty cls_Fleet
    ''' when there are no rows, and Nothing only after an exception.
    ''' </summary>
    Public Shared Function Populate_Fleet(ByVal dstDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_Fleet
        Try
            Dim lstFleets As List(Of cls_Fleet)
            lstFleets = Populate_FleetList(dstDataset, typConnection)
            If lstFleets.Count > 0 Then
                Return lstFleets.Item(0)
            Else
                Return New cls_Fleet
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Converts each row of the first table into a new cls_Fleet, in row order. Columns are read by
    ''' name, so the dataset must come from a query with the column set of GetSQL_Fleet, including
    ''' FleetNo, AccessoryEquipment and EngineModelSeries under those names. A missing column throws
    ''' and ends the loop, returning the rows converted so far. A failed query is reported and gives
    ''' an empty list; an empty result gives an empty list with no report.
    ''' </summary>
    Public Shared Function Populate_FleetList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_Fleet)
        Dim lstFleets As New List(Of cls_Fleet)

        Try
            ' The Error and False cases are handled; for True (no rows) nothing happens and the
            ' empty list is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typFleet As New cls_Fleet
                        With typFleet
                            ' Non-string columns are assigned straight from the row object through
                            ' implicit conversion, so a null in any of them throws and ends the
                            ' conversion. Only the columns guarded with IsDBNull below may be
                            ' null.
                            .ID = dtrRow.Item("ID")
                            ' Text columns use ToString, which turns a null into an empty string
                            ' instead of throwing.
                            .FleetNo = dtrRow.Item("FleetNo").ToString
                            .VehicleTypeID = dtrRow.Item("VehicleTypeID")
                            .VehicleMakeID = dtrRow.Item("VehicleMakeID")
                            .VehicleModelID = dtrRow.Item("VehicleModelID")
                            .FleetStatusID = dtrRow.Item("FleetStatusID")
                            .RegistrationNo = dtrRow.Item("RegistrationNo").ToString
                            .RegisteredStateID = dtrRow.Item("RegisteredStateID")
                            ' Nullable dates: when the column is null the property is not assigned
                            ' and keeps whatever value a new cls_Fleet starts with.
                            If Not IsDBNull(dtrRow.Item("InServiceDate")) Then .InServiceDate = dtrRow.Item("InServiceDate")
                            If Not IsDBNull(dtrRow.Item("OutServiceDate")) Then .OutServiceDate = dtrRow.Item("OutServiceDate")
                            .YearFirstRegistered = dtrRow.Item("YearFirstRegistered")
                            .GCM = dtrRow.Item("GCM")
                            .GVM = dtrRow.Item("GVM")
                            .YearManufacture = dtrRow.Item("YearManufacture")
                            .Tare = dtrRow.Item("Tare")
                            .FuelTypeID = dtrRow.Item("FuelTypeID")
                            .AccessoryEquipment = dtrRow.Item("AccessoryEquipment").ToString
                            .PalletCapacity = dtrRow.Item("PalletCapacity")
                            If Not IsDBNull(dtrRow.Item("LastOdometerReading")) Then .LastOdometerReading = dtrRow.Item("LastOdometerReading")
                            .OdometerIndicated = dtrRow.Item("OdometerIndicated")
                            .OdometerActual = dtrRow.Item("OdometerActual")
                            .OdometerReadingTypeID = dtrRow.Item("OdometerReadingTypeID")
                            .AverageKM = dtrRow.Item("AverageKM")
                            .OwningBranchID = dtrRow.Item("OwningBranchID")
                            .OperatingBranchID = dtrRow.Item("OperatingBranchID")
                            .FuelCapacity = dtrRow.Item("FuelCapacity")
                            .ChassisNo = dtrRow.Item("ChassisNo").ToString
                            .BodySizeInternalLength = dtrRow.Item("BodySizeInternalLength")
                            .BodySizeInternaHeight = dtrRow.Item("BodySizeInternaHeight")
                            .BodySizeInternaWidth = dtrRow.Item("BodySizeInternaWidth")
                            .CubicCapacity = dtrRow.Item("CubicCapacity")
                            .WeightCapacity = dtrRow.Item("WeightCapacity")
                            .LitreCapacity = dtrRow.Item("LitreCapacity")
                            .EngineMakeID = dtrRow.Item("EngineMakeID")
                            .EngineNoOnBlock = dtrRow.Item("EngineNoOnBlock").ToString
                            .EngineModelSeries = dtrRow.Item("EngineModelSeries").ToString
                            .HorsePower = dtrRow.Item("HorsePower")
                            .OpeningIndicatedOdometer = dtrRow.Item("OpeningIndicatedOdometer")
                            .OpeningActualOdometer = dtrRow.Item("OpeningActualOdometer")
                            If Not IsDBNull(dtrRow.Item("PurchaseDate")) Then .PurchaseDate = dtrRow.Item("PurchaseDate")
                            .PurchasePrice = dtrRow.Item("PurchasePrice")
                            .GL_Location = dtrRow.Item("GL_Location")
                            .GL_CostCentreID = dtrRow.Item("GL_CostCentreID")
                            .GL_AccountID = dtrRow.Item("GL_AccountID")
                            If Not IsDBNull(dtrRow.Item("RegistrationDueDate")) Then .RegistrationDueDate = dtrRow.Item("RegistrationDueDate")
                            If Not IsDBNull(dtrRow.Item("SaleDate")) Then .SaleDate = dtrRow.Item("SaleDate")
                            .SalePrice = dtrRow.Item("SalePrice")
                            If Not IsDBNull(dtrRow.Item("InsuranceDueDate")) Then .InsuranceDueDate = dtrRow.Item("InsuranceDueDate")
                            .InsuranceCompanyID = dtrRow.Item("InsuranceCompanyID")
                            .InsuranceValue = dtrRow.Item("InsuranceValue")
                            .PolicyNo = dtrRow.Item("PolicyNo").ToString
                            .OwnerTypeID = dtrRow.Item("OwnerTypeID")
                            .OwnerID = dtrRow.Item("OwnerID")
                            .OperatingDepotID = dtrRow.Item("OperatingDepotID")
                            .LicenseTypeRequiredID = dtrRow.Item("LicenseTypeRequiredID")
                            If Not IsDBNull(dtrRow.Item("LastUpdated")) Then .LastUpdated = dtrRow.Item("LastUpdated")
                            .CommodityID = dtrRow.Item("CommodityID")
                            .UserDef1ID = dtrRow.Item("UserDef1ID")
                            .UserDef2ID = dtrRow.Item("UserDef2ID")
                            .UserDef3ID = dtrRow.Item("UserDef3ID")
                            .AverageKMLitre = dtrRow.Item("AverageKMLitre")
                            .SleeperEquiped = dtrRow.Item("SleeperEquiped")
                            .FleetGroupID = dtrRow.Item("FleetGroupID")
                            .FleetVehicleNo = dtrRow.Item("FleetVehicleNo")
                            .SalesAreaID = dtrRow.Item("SalesAreaID")
                            .GPSUnit = dtrRow.Item("GPSUnit").ToString
                            .TankLicenceNo = dtrRow.Item("TankLicenceNo").ToString
                            If Not IsDBNull(dtrRow.Item("TankLicenceDueDate")) Then .TankLicenceDueDate = dtrRow.Item("TankLicenceDueDate")
                            .UpdatedByID = dtrRow.Item("UpdatedByID")
                            If Not IsDBNull(dtrRow.Item("CreatedDate")) Then .CreatedDate = dtrRow.Item("CreatedDate")
                            .CreatedByID = dtrRow.Item("CreatedByID")
                            .GPSSystemID = dtrRow.Item("GPSSystemID")
                            .NHVRAccreditationFlag = dtrRow.Item("NHVRAccreditationFlag")
                            .LabelNo = dtrRow.Item("LabelNo").ToString
                            If Not IsDBNull(dtrRow.Item("CertOfFitnessDate")) Then .CertOfFitnessDate = dtrRow.Item("CertOfFitnessDate")
                            .MaintenanceFlag = dtrRow.Item("MaintenanceFlag")
                            If Not IsDBNull(dtrRow.Item("MaintenanceEntryDate")) Then .MaintenanceEntryDate = dtrRow.Item("MaintenanceEntryDate")
                            If Not IsDBNull(dtrRow.Item("MaintenanceExitDate")) Then .MaintenanceExitDate = dtrRow.Item("MaintenanceExitDate")
                            .MassFlag = dtrRow.Item("MassFlag")
                            If Not IsDBNull(dtrRow.Item("MassEntryDate")) Then .MassEntryDate = dtrRow.Item("MassEntryDate")
                            If Not IsDBNull(dtrRow.Item("MassExitDate")) Then .MassExitDate = dtrRow.Item("MassExitDate")
                            If Not IsDBNull(dtrRow.Item("ServiceDueDate")) Then .ServiceDueDate = dtrRow.Item("ServiceDueDate")
                            If Not IsDBNull(dtrRow.Item("HydrostaticTestingDueDate")) Then .HydrostaticTestingDueDate = dtrRow.Item("HydrostaticTestingDueDate")
                            If Not IsDBNull(dtrRow.Item("VentValveTestingDueDate")) Then .VentValveTestingDueDate = dtrRow.Item("VentValveTestingDueDate")
                            If Not IsDBNull(dtrRow.Item("ExternalVehicleID")) Then .ExternalVehicleID = dtrRow.Item("ExternalVehicleID")

                        End With

                        ' The object is added only after every column has been copied, so a row
                        ' that throws partway never reaches the list.
                        lstFleets.Add(typFleet)
                    Next
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return lstFleets

    End Function

    ''' <summary>
    ''' Builds SELECT * over a derived table aliased [Fleet], so a caller's condition applies to the
    ''' projected columns rather than the base tables. The language-resolved columns can be filtered
    ''' by their plain names, and ID is no longer ambiguous between Fleet and Fleet_ML. Any new
    ''' column must be added both here and in Populate_FleetList, which reads columns by name.
    ''' </summary>
    Public Shared Function GetSQL_Fleet(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            ' The opening parenthesis is closed by the ") As [Fleet]" near the end; both ends
            ' belong together.
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [Fleet].[ID], "

            ' Nothing adds a comma between this call's text and [VehicleTypeID], so the text
            ' GenerateMLFieldStatement returns must end with its own comma. The same holds for the
            ' AccessoryEquipment and EngineModelSeries calls, where the literal before each call
            ' supplies the leading comma.
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("FleetNo", "Fleet", "Fleet_ML", "")


            sSQL &= "  [VehicleTypeID] "
            sSQL &= ", [VehicleMakeID] "
            sSQL &= ", [VehicleModelID] "
            sSQL &= ", [FleetStatusID] "
            sSQL &= ", [RegistrationNo] "
            sSQL &= ", [RegisteredStateID] "
            sSQL &= ", [InServiceDate] "
            sSQL &= ", [OutServiceDate] "
            sSQL &= ", [YearFirstRegistered] "
            sSQL &= ", [GCM] "
            sSQL &= ", [GVM] "
            sSQL &= ", [YearManufacture] "
            sSQL &= ", [Tare] "
            sSQL &= ", [FuelTypeID], "

            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("AccessoryEquipment", "Fleet", "Fleet_ML", "")

            sSQL &= "  [PalletCapacity] "
            sSQL &= ", [LastOdometerReading] "
            sSQL &= ", [OdometerIndicated] "
            sSQL &= ", [OdometerActual] "
            sSQL &= ", [OdometerReadingTypeID] "
            sSQL &= ", [AverageKM] "
            sSQL &= ", [OwningBranchID] "
            sSQL &= ", [OperatingBranchID] "
            sSQL &= ", [FuelCapacity] "
            sSQL &= ", [ChassisNo] "
            sSQL &= ", [BodySizeInternalLength] "
            sSQL &= ", [BodySizeInternaHeight] "
            sSQL &= ", [BodySizeInternaWidth] "
            sSQL &= ", [CubicCapacity] "
            sSQL &= ", [WeightCapacity] "
            sSQL &= ", [LitreCapacity] "
            sSQL &= ", [EngineMakeID] "
            sSQL &= ", [EngineNoOnBlock], "

            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("EngineModelSeries", "Fleet", "Fleet_ML", "")

            sSQL &= "  [HorsePower] "
            sSQL &= ", [OpeningIndicatedOdometer] "
            sSQL &= ", [OpeningActualOdometer] "
            sSQL &= ", [PurchaseDate] "
            sSQL &= ", [PurchasePrice] "
            sSQL &= ", [GL_Location] "
            sSQL &= ", [GL_CostCentreID] "
            sSQL &= ", [GL_AccountID] "
            sSQL &= ", [RegistrationDueDate] "
            sSQL &= ", [TankLicenceNo] "
            sSQL &= ", [TankLicenceDueDate] "
            sSQL &= ", [SaleDate] "
            sSQL &= ", [SalePrice] "
            sSQL &= ", [InsuranceDueDate] "
            sSQL &= ", [InsuranceCompanyID] "
            sSQL &= ", [InsuranceValue] "
            sSQL &= ", [PolicyNo] "
            sSQL &= ", [OwnerTypeID] "
            sSQL &= ", [OwnerID] "
            sSQL &= ", [OperatingDepotID] "
            sSQL &= ", [LicenseTypeRequiredID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UpdatedByID] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [CommodityID] "
            sSQL &= ", [UserDef1ID] "
            sSQL &= ", [UserDef2ID] "
            sSQL &= ", [UserDef3ID] "
            sSQL &= ", [AverageKMLitre] "
            sSQL &= ", [SleeperEquiped] "
            sSQL &= ", [FleetGroupID] "
            sSQL &= ", [FleetVehicleNo] "
            sSQL &= ", [SalesAreaID] "
            sSQL &= ", [GPSUnit] "
            sSQL &= ", [GPSSystemID] "
            sSQL &= ", [NHVRAccreditationFlag] "
            sSQL &= ", [LabelNo] "
            sSQL &= ", [CertOfFitnessDate] "
            sSQL &= ", [MaintenanceFlag] "
            sSQL &= ", [MaintenanceEntryDate] "
            sSQL &= ", [MaintenanceExitDate] "
            sSQL &= ", [MassFlag] "
            sSQL &= ", [MassEntryDate] "
            sSQL &= ", [MassExitDate] "
            sSQL &= ", [ServiceDueDate] "
            sSQL &= ", [HydrostaticTestingDueDate] "
            sSQL &= ", [VentValveTestingDueDate] "
            sSQL &= ", [ExternalVehicleID] "
            sSQL &= " FROM [Fleet] "
            ' A LEFT JOIN keeps fleets that have no Fleet_ML row for the language. The language
            ' filter sits in the ON clause rather than in WHERE, which is what keeps those rows in
            ' the result.
            sSQL &= " LEFT JOIN [Fleet_ML] On [Fleet_ML].[FleetID] = [Fleet].[ID] "
            sSQL &= " And [Fleet_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            ' Aliasing the derived table as [Fleet] lets conditions such as [Fleet].[ID] <> 5, as
            ' built by IsExist_Fleet, resolve against the outer query.
            sSQL &= " ) As [Fleet] "

            ' Appended with no space or keyword added, so the caller supplies both.
            sSQL &= sCondition


        Catch excError As Exception
            ' On failure the returned text is an EXEC of LogCriticalError naming this method, so a
            ' caller that runs the string runs that procedure instead of the query. Every GetSQL_
            ' builder in this class follows the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE that writes every editable column straight to Fleet, including FleetNo,
    ''' AccessoryEquipment, EngineModelSeries and ExternalVehicleID. The current odometer columns,
    ''' the opening odometers, AverageKM, AverageKMLitre and the created fields are left out. Those
    ''' change only at insert or through the odometer and average builders further down.
    ''' </summary>
    Public Shared Function GetSQL_Update_Fleet(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFleet
                sSQL = " UPDATE [Fleet] "
                sSQL &= " SET "
                ' FleetNo is written from the object here; unlike the INSERT there is no @FleetNo
                ' variant.
                sSQL &= "  [FleetNo] = " & typConnection.dbcConnector.Str2SQL(.FleetNo)
                sSQL &= ", [VehicleTypeID] = " & .VehicleTypeID
                sSQL &= ", [VehicleMakeID] = " & .VehicleMakeID
                sSQL &= ", [VehicleModelID] = " & .VehicleModelID
                sSQL &= ", [FleetStatusID] = " & .FleetStatusID
                sSQL &= ", [RegistrationNo] = " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL &= ", [RegisteredStateID] = " & .RegisteredStateID
                ' Dates go through Date2SQL and text through Str2SQL, while numeric and ID
                ' properties are concatenated directly as their string form.
                sSQL &= ", [InServiceDate] = " & typConnection.dbcConnector.Date2SQL(.InServiceDate)
                sSQL &= ", [OutServiceDate] = " & typConnection.dbcConnector.Date2SQL(.OutServiceDate)
                sSQL &= ", [YearFirstRegistered] = " & .YearFirstRegistered
                sSQL &= ", [GCM] = " & .GCM
                sSQL &= ", [GVM] = " & .GVM
                sSQL &= ", [YearManufacture] = " & .YearManufacture
                sSQL &= ", [Tare] = " & .Tare
                sSQL &= ", [FuelTypeID] = " & .FuelTypeID
                sSQL &= ", [AccessoryEquipment] = " & typConnection.dbcConnector.Str2SQL(.AccessoryEquipment)
                sSQL &= ", [PalletCapacity] = " & .PalletCapacity
                sSQL &= ", [OwningBranchID] = " & .OwningBranchID
                sSQL &= ", [OperatingBranchID] = " & .OperatingBranchID
                sSQL &= ", [FuelCapacity] = " & .FuelCapacity
                sSQL &= ", [ChassisNo] = " & typConnection.dbcConnector.Str2SQL(.ChassisNo)
                sSQL &= ", [BodySizeInternalLength] = " & .BodySizeInternalLength
                sSQL &= ", [BodySizeInternaHeight] = " & .BodySizeInternaHeight
                sSQL &= ", [BodySizeInternaWidth] = " & .BodySizeInternaWidth
                sSQL &= ", [CubicCapacity] = " & .CubicCapacity
                sSQL &= ", [WeightCapacity] = " & .WeightCapacity
                sSQL &= ", [LitreCapacity] = " & .LitreCapacity
                sSQL &= ", [EngineMakeID] = " & .EngineMakeID
                sSQL &= ", [EngineNoOnBlock] = " & typConnection.dbcConnector.Str2SQL(.EngineNoOnBlock)
                sSQL &= ", [EngineModelSeries] = " & typConnection.dbcConnector.Str2SQL(.EngineModelSeries)
                sSQL &= ", [HorsePower] = " & .HorsePower
                sSQL &= ", [PurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", [PurchasePrice] = " & .PurchasePrice
                sSQL &= ", [GL_Location] = " & .GL_Location
                sSQL &= ", [GL_CostCentreID] = " & .GL_CostCentreID
                sSQL &= ", [GL_AccountID] = " & .GL_AccountID
                sSQL &= ", [RegistrationDueDate] = " & typConnection.dbcConnector.Date2SQL(.RegistrationDueDate)
                sSQL &= ", [TankLicenceNo] = " & typConnection.dbcConnector.Str2SQL(.TankLicenceNo)
                sSQL &= ", [TankLicenceDueDate] = " & typConnection.dbcConnector.Date2SQL(.TankLicenceDueDate)
                sSQL &= ", [SaleDate] = " & typConnection.dbcConnector.Date2SQL(.SaleDate)
                sSQL &= ", [SalePrice] = " & .SalePrice
                sSQL &= ", [InsuranceDueDate] = " & typConnection.dbcConnector.Date2SQL(.InsuranceDueDate)
                sSQL &= ", [InsuranceCompanyID] = " & .InsuranceCompanyID
                sSQL &= ", [InsuranceValue] = " & .InsuranceValue
                sSQL &= ", [PolicyNo] = " & typConnection.dbcConnector.Str2SQL(.PolicyNo)
                sSQL &= ", [OwnerTypeID] = " & .OwnerTypeID
                sSQL &= ", [OwnerID] = " & .OwnerID
                sSQL &= ", [OperatingDepotID] = " & .OperatingDepotID
                sSQL &= ", [LicenseTypeRequiredID] = " & .LicenseTypeRequiredID
                ' LastUpdated comes from the server clock and UpdatedByID from the handler's
                ' current user, not from the object's own values.
                sSQL &= ", [LastUpdated] = " & "GETDATE() "
                sSQL &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [CommodityID] = " & .CommodityID
                sSQL &= ", [UserDef1ID] = " & .UserDef1ID
                sSQL &= ", [UserDef2ID] = " & .UserDef2ID
                sSQL &= ", [UserDef3ID] = " & .UserDef3ID
                sSQL &= ", [SleeperEquiped] = " & .SleeperEquiped
                sSQL &= ", [FleetGroupID] = " & .FleetGroupID
                sSQL &= ", [FleetVehicleNo] = " & .FleetVehicleNo
                sSQL &= ", [SalesAreaID] = " & .SalesAreaID
                sSQL &= ", [GPSUnit] = " & typConnection.dbcConnector.Str2SQL(.GPSUnit)
                sSQL &= ", [GPSSystemID] = " & .GPSSystemID
                sSQL &= ", [NHVRAccreditationFlag] = " & .NHVRAccreditationFlag
                sSQL &= ", [LabelNo] = " & typConnection.dbcConnector.Str2SQL(.LabelNo)
                sSQL &= ", [CertOfFitnessDate] = " & typConnection.dbcConnector.Date2SQL(.CertOfFitnessDate)
                sSQL &= ", [MaintenanceFlag] = " & .MaintenanceFlag
                sSQL &= ", [MaintenanceEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceEntryDate)
                sSQL &= ", [MaintenanceExitDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceExitDate)
                sSQL &= ", [MassFlag] = " & .MassFlag
                sSQL &= ", [MassEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MassEntryDate)
                sSQL &= ", [MassExitDate] = " & typConnection.dbcConnector.Date2SQL(.MassExitDate)
                sSQL &= ", [ServiceDueDate] = " & typConnection.dbcConnector.Date2SQL(.ServiceDueDate)
                sSQL &= ", [HydrostaticTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.HydrostaticTestingDueDate)
                sSQL &= ", [VentValveTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.VentValveTestingDueDate)
                ' Among the write statements in this class, only this full UPDATE writes
                ' ExternalVehicleID; the INSERT and the NonML UPDATE leave that column alone.
                sSQL &= ", [ExternalVehicleID] = " & typConnection.dbcConnector.Str2SQL(.ExternalVehicleID)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The statement targets a single row by primary key, so typFleet.ID must hold the
                ' saved record's ID.
                sSQL &= .ID
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Same as GetSQL_Update_Fleet but without FleetNo, AccessoryEquipment, EngineModelSeries and
    ''' ExternalVehicleID. Editing in a non-default language therefore leaves the base-table values
    ''' of those columns as they were, and UpdateFleet pairs this statement with
    ''' clsFleet_ML.Update_Fleet_ML. Any column added to the full UPDATE that is not
    ''' language-dependent must be added here too.
    ''' </summary>
    Public Shared Function GetSQL_Update_Fleet_NonML(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFleet
                sSQL = " UPDATE [Fleet] "
                sSQL &= " SET "
                sSQL &= "  [VehicleTypeID] = " & .VehicleTypeID
                sSQL &= ", [VehicleMakeID] = " & .VehicleMakeID
                sSQL &= ", [VehicleModelID] = " & .VehicleModelID
                sSQL &= ", [FleetStatusID] = " & .FleetStatusID
                sSQL &= ", [RegistrationNo] = " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL &= ", [RegisteredStateID] = " & .RegisteredStateID
                sSQL &= ", [InServiceDate] = " & typConnection.dbcConnector.Date2SQL(.InServiceDate)
                sSQL &= ", [OutServiceDate] = " & typConnection.dbcConnector.Date2SQL(.OutServiceDate)
                sSQL &= ", [YearFirstRegistered] = " & .YearFirstRegistered
                sSQL &= ", [GCM] = " & .GCM
                sSQL &= ", [GVM] = " & .GVM
                sSQL &= ", [YearManufacture] = " & .YearManufacture
                sSQL &= ", [Tare] = " & .Tare
                sSQL &= ", [FuelTypeID] = " & .FuelTypeID
                sSQL &= ", [PalletCapacity] = " & .PalletCapacity
                sSQL &= ", [OwningBranchID] = " & .OwningBranchID
                sSQL &= ", [OperatingBranchID] = " & .OperatingBranchID
                sSQL &= ", [FuelCapacity] = " & .FuelCapacity
                sSQL &= ", [ChassisNo] = " & typConnection.dbcConnector.Str2SQL(.ChassisNo)
                sSQL &= ", [BodySizeInternalLength] = " & .BodySizeInternalLength
                sSQL &= ", [BodySizeInternaHeight] = " & .BodySizeInternaHeight
                sSQL &= ", [BodySizeInternaWidth] = " & .BodySizeInternaWidth
                sSQL &= ", [CubicCapacity] = " & .CubicCapacity
                sSQL &= ", [WeightCapacity] = " & .WeightCapacity
                sSQL &= ", [LitreCapacity] = " & .LitreCapacity
                sSQL &= ", [EngineMakeID] = " & .EngineMakeID
                sSQL &= ", [EngineNoOnBlock] = " & typConnection.dbcConnector.Str2SQL(.EngineNoOnBlock)
                sSQL &= ", [HorsePower] = " & .HorsePower
                sSQL &= ", [PurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", [PurchasePrice] = " & .PurchasePrice
                sSQL &= ", [GL_Location] = " & .GL_Location
                sSQL &= ", [GL_CostCentreID] = " & .GL_CostCentreID
                sSQL &= ", [GL_AccountID] = " & .GL_AccountID
                sSQL &= ", [RegistrationDueDate] = " & typConnection.dbcConnector.Date2SQL(.RegistrationDueDate)
                sSQL &= ", [TankLicenceNo] = " & typConnection.dbcConnector.Str2SQL(.TankLicenceNo)
                sSQL &= ", [TankLicenceDueDate] = " & typConnection.dbcConnector.Date2SQL(.TankLicenceDueDate)
                sSQL &= ", [SaleDate] = " & typConnection.dbcConnector.Date2SQL(.SaleDate)
                sSQL &= ", [SalePrice] = " & .SalePrice
                sSQL &= ", [InsuranceDueDate] = " & typConnection.dbcConnector.Date2SQL(.InsuranceDueDate)
                sSQL &= ", [InsuranceCompanyID] = " & .InsuranceCompanyID
                sSQL &= ", [InsuranceValue] = " & .InsuranceValue
                sSQL &= ", [PolicyNo] = " & typConnection.dbcConnector.Str2SQL(.PolicyNo)
                sSQL &= ", [OwnerTypeID] = " & .OwnerTypeID
                sSQL &= ", [OwnerID] = " & .OwnerID
                sSQL &= ", [OperatingDepotID] = " & .OperatingDepotID
                sSQL &= ", [LicenseTypeRequiredID] = " & .LicenseTypeRequiredID
                sSQL &= ", [LastUpdated] = " & "GETDATE() "
                sSQL &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [CommodityID] = " & .CommodityID
                sSQL &= ", [UserDef1ID] = " & .UserDef1ID
                sSQL &= ", [UserDef2ID] = " & .UserDef2ID
                sSQL &= ", [UserDef3ID] = " & .UserDef3ID
                sSQL &= ", [SleeperEquiped] = " & .SleeperEquiped
                sSQL &= ", [FleetGroupID] = " & .FleetGroupID
                sSQL &= ", [FleetVehicleNo] = " & .FleetVehicleNo
                sSQL &= ", [SalesAreaID] = " & .SalesAreaID
                sSQL &= ", [GPSUnit] = " & typConnection.dbcConnector.Str2SQL(.GPSUnit)
                sSQL &= ", [GPSSystemID] = " & .GPSSystemID
                sSQL &= ", [NHVRAccreditationFlag] = " & .NHVRAccreditationFlag
                sSQL &= ", [LabelNo] = " & typConnection.dbcConnector.Str2SQL(.LabelNo)
                sSQL &= ", [CertOfFitnessDate] = " & typConnection.dbcConnector.Date2SQL(.CertOfFitnessDate)
                sSQL &= ", [MaintenanceFlag] = " & .MaintenanceFlag
                sSQL &= ", [MaintenanceEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceEntryDate)
                sSQL &= ", [MaintenanceExitDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceExitDate)
                sSQL &= ", [MassFlag] = " & .MassFlag
                sSQL &= ", [MassEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MassEntryDate)
                sSQL &= ", [MassExitDate] = " & typConnection.dbcConnector.Date2SQL(.MassExitDate)
                sSQL &= ", [ServiceDueDate] = " & typConnection.dbcConnector.Date2SQL(.ServiceDueDate)
                sSQL &= ", [HydrostaticTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.HydrostaticTestingDueDate)
                sSQL &= ", [VentValveTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.VentValveTestingDueDate)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Insert_Fleet(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFleet
                sSQL = " INSERT INTO [Fleet] "
                sSQL &= " ( "
                sSQL &= "  [FleetNo] "
                sSQL &= ", [VehicleTypeID] "
                sSQL &= ", [VehicleMakeID] "
                sSQL &= ", [VehicleModelID] "
                sSQL &= ", [FleetStatusID] "
                sSQL &= ", [RegistrationNo] "
                sSQL &= ", [RegisteredStateID] "
                sSQL &= ", [InServiceDate] "
                sSQL &= ", [OutServiceDate] "
                sSQL &= ", [YearFirstRegistered] "
                sSQL &= ", [GCM] "
                sSQL &= ", [GVM] "
                sSQL &= ", [YearManufacture] "
                sSQL &= ", [Tare] "
                sSQL &= ", [FuelTypeID] "
                sSQL &= ", [AccessoryEquipment] "
                sSQL &= ", [PalletCapacity] "
                sSQL &= ", [LastOdometerReading] "
                sSQL &= ", [OdometerIndicated] "
                sSQL &= ", [OdometerActual] "
                sSQL &= ", [OdometerReadingTypeID] "
                sSQL &= ", [AverageKM] "
                sSQL &= ", [OwningBranchID] "
                sSQL &= ", [OperatingBranchID] "
                sSQL &= ", [FuelCapacity] "
                sSQL &= ", [ChassisNo] "
                sSQL &= ", [BodySizeInternalLength] "
                sSQL &= ", [BodySizeInternaHeight] "
                sSQL &= ", [BodySizeInternaWidth] "
                sSQL &= ", [CubicCapacity] "
                sSQL &= ", [WeightCapacity] "
                sSQL &= ", [LitreCapacity] "
                sSQL &= ", [EngineMakeID] "
                sSQL &= ", [EngineNoOnBlock] "
                sSQL &= ", [EngineModelSeries] "
                sSQL &= ", [HorsePower] "
                sSQL &= ", [OpeningIndicatedOdometer] "
                sSQL &= ", [OpeningActualOdometer] "
                sSQL &= ", [PurchaseDate] "
                sSQL &= ", [PurchasePrice] "
                sSQL &= ", [GL_Location] "
                sSQL &= ", [GL_CostCentreID] "
                sSQL &= ", [GL_AccountID] "
                sSQL &= ", [RegistrationDueDate] "
                sSQL &= ", [TankLicenceNo] "
                sSQL &= ", [TankLicenceDueDate] "
                sSQL &= ", [SaleDate] "
                sSQL &= ", [SalePrice] "
                sSQL &= ", [InsuranceDueDate] "
                sSQL &= ", [InsuranceCompanyID] "
                sSQL &= ", [InsuranceValue] "
                sSQL &= ", [PolicyNo] "
                sSQL &= ", [OwnerTypeID] "
                sSQL &= ", [OwnerID] "
                sSQL &= ", [OperatingDepotID] "
                sSQL &= ", [LicenseTypeRequiredID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [CommodityID] "
                sSQL &= ", [UserDef1ID] "
                sSQL &= ", [UserDef2ID] "
                sSQL &= ", [UserDef3ID] "
                sSQL &= ", [AverageKMLitre] "
                sSQL &= ", [SleeperEquiped] "
                sSQL &= ", [FleetGroupID] "
                sSQL &= ", [FleetVehicleNo] "
                sSQL &= ", [SalesAreaID] "
                sSQL &= ", [GPSUnit] "
                sSQL &= ", [GPSSystemID] "
                sSQL &= ", [NHVRAccreditationFlag] "
                sSQL &= ", [LabelNo] "
                sSQL &= ", [CertOfFitnessDate] "
                sSQL &= ", [MaintenanceFlag] "
                sSQL &= ", [MaintenanceEntryDate] "
                sSQL &= ", [MaintenanceExitDate] "
                sSQL &= ", [MassFlag] "
                sSQL &= ", [MassEntryDate] "
                sSQL &= ", [MassExitDate] "
                sSQL &= ", [ServiceDueDate] "
                sSQL &= ", [HydrostaticTestingDueDate] "
                sSQL &= ", [VentValveTestingDueDate] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Must stay in step with the _AutoNumber test in InsertFleet: the variable is
                ' referenced here only when that method has declared it.
                If ._AutoNumber Then
                    sSQL &= "  @FleetNo "
                Else
                    sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.FleetNo)
                End If
                sSQL &= ", " & .VehicleTypeID
                sSQL &= ", " & .VehicleMakeID
                sSQL &= ", " & .VehicleModelID
                sSQL &= ", " & .FleetStatusID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL &= ", " & .RegisteredStateID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.InServiceDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.OutServiceDate)
                sSQL &= ", " & .YearFirstRegistered
                sSQL &= ", " & .GCM
                sSQL &= ", " & .GVM
                sSQL &= ", " & .YearManufacture
                sSQL &= ", " & .Tare
                sSQL &= ", " & .FuelTypeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccessoryEquipment)
                sSQL &= ", " & .PalletCapacity
                ' LastOdometerReading is a date column and goes through Date2SQL. The current
                ' odometer values are copied from the object as they stand.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastOdometerReading)
                sSQL &= ", " & .OdometerIndicated
                sSQL &= ", " & .OdometerActual
                sSQL &= ", " & .OdometerReadingTypeID
                sSQL &= ", " & .AverageKM
                sSQL &= ", " & .OwningBranchID
                sSQL &= ", " & .OperatingBranchID
                sSQL &= ", " & .FuelCapacity
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ChassisNo)
                sSQL &= ", " & .BodySizeInternalLength
                sSQL &= ", " & .BodySizeInternaHeight
                sSQL &= ", " & .BodySizeInternaWidth
                sSQL &= ", " & .CubicCapacity
                sSQL &= ", " & .WeightCapacity
                sSQL &= ", " & .LitreCapacity
                sSQL &= ", " & .EngineMakeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EngineNoOnBlock)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EngineModelSeries)
                sSQL &= ", " & .HorsePower
                ' The opening pair is stored as given; the offset between them is stored
                ' separately by PopulateOdometer on the new TMS_Odometer row.
                sSQL &= ", " & .OpeningIndicatedOdometer
                sSQL &= ", " & .OpeningActualOdometer
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", " & .PurchasePrice
                sSQL &= ", " & .GL_Location
                sSQL &= ", " & .GL_CostCentreID
                sSQL &= ", " & .GL_AccountID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.RegistrationDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TankLicenceNo)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TankLicenceDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.SaleDate)
                sSQL &= ", " & .SalePrice
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.InsuranceDueDate)
                sSQL &= ", " & .InsuranceCompanyID
                sSQL &= ", " & .InsuranceValue
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PolicyNo)
                sSQL &= ", " & .OwnerTypeID
                sSQL &= ", " & .OwnerID
                sSQL &= ", " & .OperatingDepotID
                sSQL &= ", " & .LicenseTypeRequiredID
                ' The audit columns map by position: LastUpdated gets GETDATE(), UpdatedByID gets
                ' 0, CreatedDate gets GETDATE() and CreatedByID gets the handler's user. A new
                ' record therefore shows updating user 0 until its first UpdateFleet.
                sSQL &= ", " & "GETDATE() "
                sSQL &= ", 0 "
                sSQL &= ", " & "GETDATE() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & .CommodityID
                sSQL &= ", " & .UserDef1ID
                sSQL &= ", " & .UserDef2ID
                sSQL &= ", " & .UserDef3ID
                sSQL &= ", " & .AverageKMLitre
                sSQL &= ", " & .SleeperEquiped
                sSQL &= ", " & .FleetGroupID
                sSQL &= ", " & .FleetVehicleNo
                sSQL &= ", " & .SalesAreaID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSUnit)
                sSQL &= ", " & .GPSSystemID
                sSQL &= ", " & .NHVRAccreditationFlag
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LabelNo)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CertOfFitnessDate)
                sSQL &= ", " & .MaintenanceFlag
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MaintenanceEntryDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MaintenanceExitDate)
                sSQL &= ", " & .MassFlag
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MassEntryDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MassExitDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ServiceDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.HydrostaticTestingDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.VentValveTestingDueDate)
                sSQL &= " ) "
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Copies a reading's indicated and actual kilometres, type and read date onto the fleet's
    ''' current odometer columns for the reading's FleetID. It overwrites them whether or not the
    ''' reading is newer than the stored LastOdometerReading, so callers decide which reading counts
    ''' as latest.
    ''' </summary>
    Public Shared Function GetSQL_UpdateFleetOdo(ByVal typOdometerReading As cls_TMS_OdometerReading, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typOdometerReading
                sSQL = " UPDATE [Fleet] "
                sSQL &= " SET "
                sSQL &= " OdometerIndicated = " & typOdometerReading.IndicatedOdomKms
                sSQL &= ", OdometerActual = " & typOdometerReading.ActualOdomKms
                sSQL &= ", OdometerReadingTypeID = " & typOdometerReading.TypeID
                sSQL &= ", LastOdometerReading = " & typConnection.dbcConnector.Date2SQL(typOdometerReading.ReadDate)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row comes from the reading's FleetID, not from any Fleet object, so the
                ' reading must already carry its fleet.
                sSQL &= .FleetID

            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets AverageKM to kilometres per day over the fleet's latest confirmed
    ''' readings. Distance is the largest minus the smallest actual reading among them, and days are
    ''' the span between their earliest and latest ReadDate. Readings of 10000 km on day 1 and 10600
    ''' km on day 4 give (10600 - 10000) / 3 = 200. With no confirmed readings the inner join yields
    ''' no row and AverageKM stays as it was.
    ''' </summary>
    Public Shared Function GetSQL_Update_FleetAverageKM(ByVal lFleetID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim iNumReadings As Integer
        Try
            ' The reading count comes from the NUM_ODOMETER_READINGS client preference; CInt
            ' throws on a non-numeric value, which ends in the LogCriticalError text.
            iNumReadings = CInt(clsClientPreferences.GetClientPrefDefaultID("NUM_ODOMETER_READINGS", typConnection))
            ' Only 0 is replaced, so an unset preference means the latest two readings.
            If iNumReadings = 0 Then iNumReadings = 2

            ' We changed to average by time and distance - 
            ' Problem is we need to know what are we going to average for if we don't have an idea of what we are averaging 
            ' Possibilities: Average fuel usage / Average odometer reading 
            sSQL = " UPDATE [Fleet] " & vbNewLine
            sSQL &= " SET " & vbNewLine
            sSQL &= " AverageKM = Averages.AverageKM " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "   Fleet " & vbNewLine
            sSQL &= " INNER JOIN ( " & vbNewLine
            sSQL &= "       SELECT " & vbNewLine
            ' A zero-day span becomes a divisor of 1. With a single reading, or several on one
            ' day, MAX equals MIN only when the kilometres match, so same-day readings give the
            ' raw distance rather than a per-day figure.
            sSQL &= "           (MAX(Lines.ActualOdomKMs) - MIN(Lines.ActualOdomKMs)) / CASE WHEN (DATEDIFF(dd, MIN(Lines.ReadDate), MAX(Lines.ReadDate))) = 0 THEN 1 ELSE (DATEDIFF(dd, MIN(Lines.ReadDate), MAX(Lines.ReadDate))) END AS AverageKM " & vbNewLine
            sSQL &= "         , Fleet.ID AS FleetID" & vbNewLine
            sSQL &= "       FROM Fleet " & vbNewLine
            sSQL &= "       INNER JOIN ( " & vbNewLine
            ' TOP n with ORDER BY ReadDate DESC keeps the n most recent confirmed readings of this
            ' fleet; the MAX and MIN above see only those.
            sSQL &= "           SELECT TOP " & iNumReadings & " ActualOdomKMs, ReadDate, FleetID FROM TMS_OdometerReading WHERE FleetID = " & lFleetID & " AND [Confirmed] = 1 ORDER BY ReadDate DESC" & vbNewLine
            sSQL &= "        ) AS Lines ON Lines.FleetID = Fleet.ID " & vbNewLine
            sSQL &= "        WHERE [ID] = " & lFleetID
            sSQL &= "        GROUP BY Fleet.ID" & vbNewLine
            sSQL &= " ) AS Averages ON Averages.FleetID = Fleet.ID "

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets AverageKMLitre to the distance covered across the fleet's latest
    ''' fuel transactions that have a linked odometer reading, divided by the litres of the single
    ''' most recent non-zero fuel transaction, rounded to two decimals. The count of transactions
    ''' comes from NUM_ODOMETER_READINGS, with 0 meaning 2. Readings of 50000 and 50450 km with a
    ''' latest fill of 90 litres give ROUND(450 / 90, 2) = 5.
    ''' </summary>
    Public Shared Function GetSQL_Update_FleetAverageKMPerLitre(ByVal lFleetID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim iNumReadings As Integer

        Try
            iNumReadings = CInt(clsClientPreferences.GetClientPrefDefaultID("NUM_ODOMETER_READINGS", typConnection))
            If iNumReadings = 0 Then iNumReadings = 2

            sSQL = " UPDATE [Fleet] " & vbNewLine
            sSQL &= " SET " & vbNewLine
            sSQL &= " AverageKMLitre = Averages.AverageKMLitre " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "   Fleet " & vbNewLine
            sSQL &= " INNER JOIN ( " & vbNewLine
            sSQL &= "       SELECT " & vbNewLine
            'We need to also get the recent last fuel transaction quantity
            sSQL &= "           ROUND((MAX(Lines.ActualOdomKMs) - MIN(Lines.ActualOdomKMs)) / (SELECT SUM(Litres) FROM (SELECT TOP 1 Litres FROM TMS_FuelTransaction WHERE FleetID = " & lFleetID & " AND Litres <> 0 "
            sSQL &= "           ORDER BY TransDate DESC) AS SubLines), 2) AS AverageKMLitre" & vbNewLine
            sSQL &= "         , Fleet.ID AS FleetID" & vbNewLine
            sSQL &= "       FROM Fleet " & vbNewLine
            sSQL &= "       INNER JOIN ( " & vbNewLine
            ' The inner selection picks fuel transactions by date and brings each one's linked
            ' odometer kilometres with it, so distance is measured between fills.
            sSQL &= "           SELECT TOP " & iNumReadings & " TMS_OdometerReading.ActualOdomKms, TMS_FuelTransaction.TransDate, TMS_FuelTransaction.FleetID, TMS_FuelTransaction.ID " & vbNewLine
            sSQL &= "           FROM TMS_FuelTransaction " & vbNewLine
            ' Readings are matched to fuel transactions through ReferenceID and a read type looked
            ' up with clsParamVar.GetID, so a fuel transaction without such a reading is not
            ' counted.
            sSQL &= "           INNER JOIN TMS_OdometerReading ON TMS_OdometerReading.ReferenceID = TMS_FuelTransaction.ID AND TMS_OdometerReading.TypeID = " & clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", 3, CType(4, ManageParameters.ReturnTypes), False) & vbNewLine
            sSQL &= "           WHERE TMS_FuelTransaction.FleetID = " & lFleetID & " AND Litres <> 0 " & vbNewLine
            ' Most recent transactions first, so TOP n keeps the latest n fills.
            sSQL &= "           ORDER BY TransDate DESC " & vbNewLine
            sSQL &= "        ) AS Lines ON Lines.FleetID = Fleet.ID " & vbNewLine
            sSQL &= "        WHERE Fleet.[ID] = " & lFleetID
            sSQL &= "        GROUP BY Fleet.ID" & vbNewLine
            sSQL &= " ) AS Averages ON AVerages.FleetID = Fleet.ID "

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Resolves the VEHICLE_STATUS parameter ID for the given eFleetStatus value with
    ''' clsParamVar.GetID and returns one UPDATE for that fleet. The statement ends in a semicolon
    ''' and newline, so several of them can be concatenated into one batch by the caller.
    ''' </summary>
    Public Shared Function GetSQL_SetFleetStatus(ByVal lFleetID As Long, ByVal eStatus As eFleetStatus, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim lFleetStatusID As Long

        Try

            lFleetStatusID = clsParamVar.GetID(typConnection, "VEHICLE_STATUS", eStatus, CType(4, ManageParameters.ReturnTypes), False)
            sSQL = " UPDATE [Fleet] SET [FleetStatusID] = " & lFleetStatusID & " WHERE [ID] = " & lFleetID & "; " & vbNewLine

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Lookup for a search text box by ID, by FleetNo (Code) or by RegistrationNo (Description). On
    ''' exactly one match it writes the ID, FleetNo and RegistrationNo back through the ByRef
    ''' arguments and returns True. No match, more than one match or an error returns False and
    ''' leaves those arguments unchanged. When sSearch1 is "1", Code and Description searches are
    ''' limited to fleets whose vehicle type has PrimeMoverFlag equal to YesNoType.Yes.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            Dim dstData As DataSet

            ' Non-ID searches are wrapped in a derived table so the WHERE can refer to FleetNo as
            ' GenerateMLFieldStatement produces it. TOP 2 is enough to tell a single match from
            ' several without reading them all.
            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [Fleet].[ID], "

            ' As in GetSQL_Fleet, the generated text must supply the comma before the next column.
            sSQL &= chlHandler.GenerateMLFieldStatement("FleetNo", "Fleet", "Fleet_ML", "")


            If eSearch <> eSearchField.ID Then
                ' The vehicle type column and its join are added only in the wrapped form, since
                ' only that form filters on PrimeMoverFlag.
                If sSearch1 = "1" Then
                    sSQL &= " TMS_VehicleType.PrimeMoverFlag, "
                End If
            End If

            sSQL &= " [RegistrationNo] "
            sSQL &= " FROM [Fleet] "
            sSQL &= " LEFT JOIN [Fleet_ML] ON [Fleet_ML].[FleetID] = [Fleet].[ID]"
            sSQL &= " AND [Fleet_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            If eSearch <> eSearchField.ID Then
                If sSearch1 = "1" Then
                    sSQL &= " LEFT JOIN TMS_VehicleType ON TMS_VehicleType.ID = Fleet.VehicleTypeID "
                End If
            End If

            ' The ID search is neither wrapped nor limited by TOP and relies on ID matching at
            ' most one row.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [Fleet].[ID] = " & lID
            Else

                sSQL &= " ) As [Fleet] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " FleetNo = " & chlHandler.DatabaseObject.Str2SQL(
                            sCode)
                    Case eSearchField.Description
                        sSQL &= " RegistrationNo = " & chlHandler.DatabaseObject.Str2SQL(
                            sDescription)
                End Select

                ' Filters on the PrimeMoverFlag column selected above; for fleets with no matching
                ' vehicle type the column is null and the row is excluded.
                If sSearch1 = "1" Then
                    sSQL &= " AND PrimeMoverFlag = " & YesNoType.Yes
                End If

            End If

            dstData = chlHandler.DatabaseObject.GetDataSet(sSQL)
            With chlHandler.DatabaseObject
                Select Case .DatasetIsEmpty(dstData)
                    Case TrueFalseErrorType.Error
                        chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                               .GetErrorException(), vbCritical)
                        Return False
                    Case TrueFalseErrorType.True
                        Return False
                    Case TrueFalseErrorType.False
                        ' Two rows mean the code or registration matches more than one fleet, so
                        ' nothing is written back.
                        If dstData.Tables(0).Rows.Count > 1 Then
                            Return False
                        Else
                            ' These assignments convert the row values implicitly, so a null
                            ' FleetNo or RegistrationNo throws and lands in the catch, which
                            ' reports with vbExclamation rather than vbCritical and returns False.
                            sCode = dstData.Tables(0).Rows(0)("FleetNo")
                            sDescription = dstData.Tables(0).Rows(0)("RegistrationNo")
                            lID = dstData.Tables(0).Rows(0)("ID")
                            Return True
                        End If
                End Select
            End With

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbExclamation)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the fleet's stored AverageKM, falling back to the vehicle type's AverageDistance
    ''' when that value is 0. If the fleet is not found, Populate_Fleet returns an empty cls_Fleet
    ''' and the fallback uses its VehicleTypeID. On an exception it returns whatever was assigned to
    ''' GetAverageDistance so far, which is 0 if nothing was.
    ''' </summary>
    Public Shared Function GetAverageDistance(ByVal lFleetID As Long, ByVal typConnection As clsConnectionVars) As Double
        Try
            Dim sSQL As String = ""
            Dim typFleet As cls_Fleet
            ' Goes through GetSQL_Fleet and Populate_Fleet rather than GetFleet, so the status
            ' lookup is skipped, since only AverageKM and VehicleTypeID are needed.
            sSQL = GetSQL_Fleet(" WHERE ID = " & lFleetID, typConnection)
            typFleet = Populate_Fleet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
            GetAverageDistance = typFleet.AverageKM
            If GetAverageDistance = 0 Then GetAverageDistance = clsVehicleType.GetTMS_VehicleType(typFleet.VehicleTypeID, typConnection).AverageDistance

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
        End Try
    End Function

End Class
