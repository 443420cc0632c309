' Loads, saves and describes fuel transaction rows in TMS_FuelTransaction by building SQL text and
' running it through the connection's dbcConnector. Reads go through GetTMS_FuelTransaction, which
' selects the row, maps it with Populate_TMS_FuelTransaction and then fills the code and
' description fields from parameter lists and the depot, driver and fleet tables. Inserts and
' updates follow one order: resolve the odometer reading type, build the reading from the fleet's
' offset, work out the distance since the fleet's previous transaction, write the row and its
' reading, then recompute the next transaction's distance. All of that runs in one database
' transaction unless the caller opened one itself. Each method reports exceptions through
' chlHandler.Err_Handler and returns a default or partly filled value instead of rethrowing.
Imports DBConnector
Imports CentralHandlerLibrary
Imports AdvancedTextBox

''' <summary>
''' Apart from GetDetails, every member is Shared and keeps no state between calls; the connection,
''' parameter cache and error handler all arrive through the clsConnectionVars argument.
''' </summary>
Public Class clsFuelTransaction
    Implements iGetDetails

#Region " Populate Functions "

    ''' <summary>
    ''' Looks up StatusID in the FUEL_TRANSACTION_STATUS parameter list and copies its Code,
    ''' Description and NumField1 into the status fields; if anything throws, the error is reported
    ''' and fields already copied keep their new values.
    ''' </summary>
    Public Shared Sub PopulateStatus(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim typParamItem As ManageParameters.cls_Param

            typParamItem = typConnection.prmParameters.GetParamClass("FUEL_TRANSACTION_STATUS", typFuelTransaction.StatusID)
            typFuelTransaction._StatusCode = typParamItem.Code
            typFuelTransaction._StatusDescription = typParamItem.Description
            typFuelTransaction._StatusNumeric = typParamItem.NumField1
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same parameter lookup pattern as PopulateStatus, using the FUEL_PAYMENT_TYPE list keyed by
    ''' PaymentTypeID; payment types carry no numeric field.
    ''' </summary>
    Public Shared Sub PopulatePaymentType(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim typParamItem As ManageParameters.cls_Param

            typParamItem = typConnection.prmParameters.GetParamClass("FUEL_PAYMENT_TYPE", typFuelTransaction.PaymentTypeID)
            typFuelTransaction._PaymentTypeCode = typParamItem.Code
            typFuelTransaction._PaymentTypeDescription = typParamItem.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the parameter-based lookups, the depot comes from its own table: a SELECT filtered on
    ''' DepotID is run and row 0 of the result is mapped before Code and Name are copied.
    ''' </summary>
    Public Shared Sub PopulateDepot(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim StrSQL As String = ""
            Dim typDepot As cls_TMS_Depot

            ' DepotID is a Long, so concatenating it gives a plain numeric literal in the WHERE
            ' clause.
            StrSQL = clsTMS_Depot.GetSQL_TMS_Depot(" WHERE ID = " & typFuelTransaction.DepotID, typConnection)
            typDepot = clsTMS_Depot.Populate_TMS_Depot(typConnection.dbcConnector.GetDataSet(StrSQL), typConnection, 0)
            typFuelTransaction._DepotCode = typDepot.Code
            typFuelTransaction._DepotDescription = typDepot.Name
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves LocationID against the FUEL_LOCATION parameter list; this is separate from the
    ''' free-text LocationDesc column, which Populate_TMS_FuelTransaction reads straight from the
    ''' row.
    ''' </summary>
    Public Shared Sub PopulateLocation(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim typParamItem As ManageParameters.cls_Param

            typParamItem = typConnection.prmParameters.GetParamClass("FUEL_LOCATION", typFuelTransaction.LocationID)
            typFuelTransaction._LocationCode = typParamItem.Code
            typFuelTransaction._LocationDescription = typParamItem.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the driver row by DriverID; the employee number serves as the code and the driver's
    ''' name as the description.
    ''' </summary>
    Public Shared Sub PopulateDriver(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim StrSQL As String = ""
            Dim typDriver As cls_TMS_Driver

            StrSQL = DBStructure.clsDriver.GetSQL_TMS_Driver(" WHERE ID = " & typFuelTransaction.DriverID, typConnection)
            typDriver = DBStructure.clsDriver.Populate_TMS_Driver(typConnection.dbcConnector.GetDataSet(StrSQL), typConnection, 0)
            typFuelTransaction._DriverCode = typDriver.EmployeeNo
            typFuelTransaction._DriverDescription = typDriver.Name
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the fleet row by FleetID; FleetNo is used as the code and the registration number as
    ''' the description.
    ''' </summary>
    Public Shared Sub PopulateFleet(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim StrSQL As String = ""
            Dim typFleet As cls_Fleet

            StrSQL = DBStructure.clsFleet.GetSQL_Fleet(" WHERE ID = " & typFuelTransaction.FleetID, typConnection)
            typFleet = DBStructure.clsFleet.Populate_Fleet(typConnection.dbcConnector.GetDataSet(StrSQL), typConnection, 0)
            typFuelTransaction._FleetCode = typFleet.FleetNo
            typFuelTransaction._FleetDescription = typFleet.RegistrationNo
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves FuelTypeID against the FUEL_TYPE parameter list and copies its code and
    ''' description.
    ''' </summary>
    Public Shared Sub PopulateFuelType(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim typParamItem As ManageParameters.cls_Param

            typParamItem = typConnection.prmParameters.GetParamClass("FUEL_TYPE", typFuelTransaction.FuelTypeID)
            typFuelTransaction._FuelTypeCode = typParamItem.Code
            typFuelTransaction._FuelTypeDescription = typParamItem.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves TypeID against FUEL_TRANS_TYPE and, like PopulateStatus, also keeps NumField1 of
    ''' the matching parameter as the type's numeric value.
    ''' </summary>
    Public Shared Sub PopulateTransactionType(typFuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars)
        Try
            Dim typParamItem As ManageParameters.cls_Param

            typParamItem = typConnection.prmParameters.GetParamClass("FUEL_TRANS_TYPE", typFuelTransaction.TypeID)
            typFuelTransaction._TypeCode = typParamItem.Code
            typFuelTransaction._TypeDescription = typParamItem.Description
            typFuelTransaction._TypeNumericValue = typParamItem.NumField1
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region " Table Specific Functions "

#Region " Get / Populate Functions "
    '''<summary>Populate an object of type cls_TMS_FuelTransaction with data from the database.</summary>
    '''<param name="dtsDataset">A dataset holding the relevant data.</param>
    '''<param name="lRow">The relevant line of data within the dataset (defaults to 0).</param>
    '''<returns>An object of type cls_TMS_FuelTransaction populated with the relevant data.</returns>
    Public Shared Function Populate_TMS_FuelTransaction(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_FuelTransaction
        ' Created before the Try so the caller always receives an object, even when the dataset is
        ' empty or the mapping fails part way.
        Dim typTMS_FuelTransaction As New cls_TMS_FuelTransaction

        Try

            Dim dtrDatarow As DataRow
            Dim iResult As TrueFalseErrorType

            ' DatasetIsEmpty has three outcomes: Error reports the connector's stored exception,
            ' True leaves the object with default values, and False maps the requested row.
            iResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If iResult <> TrueFalseErrorType.Error Then
                If iResult = TrueFalseErrorType.False Then
                    ' An lRow beyond the table's rows throws here, before any field is set, so the
                    ' caller receives a blank object after the error is reported.
                    dtrDatarow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    ' Only TransDate and LastUpdated are checked for DBNull; every other column
                    ' must hold a value, because a conversion of DBNull throws and leaves the
                    ' fields after it unset.
                    typTMS_FuelTransaction.ID = CLng(dtrDatarow("ID"))
                    typTMS_FuelTransaction.TransNumber = dtrDatarow("TransNumber").ToString
                    typTMS_FuelTransaction.TypeID = CLng(dtrDatarow("TypeID"))
                    ' A null TransDate leaves the property at the Date default rather than
                    ' throwing.
                    If Not IsDBNull(dtrDatarow("TransDate")) Then
                        typTMS_FuelTransaction.TransDate = CDate(dtrDatarow("TransDate"))
                    End If
                    typTMS_FuelTransaction.PaymentTypeID = CLng(dtrDatarow("PaymentTypeID"))
                    typTMS_FuelTransaction.AccountCardID = CLng(dtrDatarow("AccountCardID"))
                    typTMS_FuelTransaction.LocationID = CLng(dtrDatarow("LocationID"))
                    typTMS_FuelTransaction.LocationDesc = dtrDatarow("LocationDesc").ToString
                    typTMS_FuelTransaction.DepotID = CLng(dtrDatarow("DepotID"))
                    typTMS_FuelTransaction.RefNumber = dtrDatarow("RefNumber").ToString
                    typTMS_FuelTransaction.DriverID = CLng(dtrDatarow("DriverID"))
                    typTMS_FuelTransaction.FleetID = CLng(dtrDatarow("FleetID"))
                    typTMS_FuelTransaction.ManifestID = CLng(dtrDatarow("ManifestID"))
                    ' The stored integer is cast to e_ManifestJobType without a range check, so a
                    ' value with no matching member still passes through.
                    typTMS_FuelTransaction.ManifestJobType = CType(dtrDatarow("ManifestJobType"), e_ManifestJobType)
                    typTMS_FuelTransaction.IndicatedOdomKms = CInt(dtrDatarow("IndicatedOdomKms"))
                    typTMS_FuelTransaction.ActualOdomKms = CInt(dtrDatarow("ActualOdomKms"))
                    typTMS_FuelTransaction.DistanceTravelled = CInt(dtrDatarow("DistanceTravelled"))
                    typTMS_FuelTransaction.FuelTypeID = CLng(dtrDatarow("FuelTypeID"))
                    typTMS_FuelTransaction.Litres = CDbl(dtrDatarow("Litres"))
                    typTMS_FuelTransaction.Price = CDbl(dtrDatarow("Price"))
                    typTMS_FuelTransaction.Discount = CDbl(dtrDatarow("Discount"))
                    typTMS_FuelTransaction.Rebate = CDbl(dtrDatarow("Rebate"))
                    typTMS_FuelTransaction.TransFee = CDbl(dtrDatarow("TransFee"))
                    typTMS_FuelTransaction.TotalPrice = CDbl(dtrDatarow("TotalPrice"))
                    typTMS_FuelTransaction.Comment = dtrDatarow("Comment").ToString
                    typTMS_FuelTransaction.Validated = CInt(dtrDatarow("Validated"))
                    ' Guarded like TransDate: a null LastUpdated leaves the default Date in place.
                    If Not IsDBNull(dtrDatarow("LastUpdated")) Then
                        typTMS_FuelTransaction.LastUpdated = CDate(dtrDatarow("LastUpdated"))
                    End If
                    typTMS_FuelTransaction.StatusID = CLng(dtrDatarow("StatusID"))

                    dtrDatarow = Nothing
                End If
            Else
                ' Reached only when the connector itself failed to produce the dataset, as opposed
                ' to returning no rows.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_FuelTransaction
    End Function
#End Region

#Region " Update Database Functions "

    ''' <summary>Updates the relevant data on the database.</summary>
    ''' <param name="typTMS_FuelTransaction">An object of type cls_TMS_FuelTransaction holding the relevant data.</param>
    ''' <returns>A boolean indicating whether or not the update succeeded.</returns>
    Public Shared Function UpdateTMS_FuelTransaction(ByVal typTMS_FuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars,
                                                     Optional bDoNoCommit As Boolean = False) As Boolean
        ' Stays False if an exception is thrown before any step has succeeded.
        Dim bSuccess As Boolean = False
        Try
            Dim strSQL As String = ""
            Dim typOdometerReading As New cls_TMS_OdometerReading
            Dim bFillOdometer As Boolean

            ' Zero means the reading type is not yet known; it is resolved as the
            ' ODOMETER_READ_TYPE parameter whose NumField1 equals eOdomReadingType.Other and
            ' cached on the object, because PopulateReading, PopulateDistanceTravelled and
            ' UpdateNextDistTravelled all filter TMS_OdometerReading on it.
            If typTMS_FuelTransaction._OdoReadingTypeID = 0 Then
                typTMS_FuelTransaction._OdoReadingTypeID = CType(typConnection.prmParameters.GetParamID("ODOMETER_READ_TYPE",
                        ManageParameters.SearchParam_Types.NumField1, CStr(eOdomReadingType.Other), ManageParameters.SearchParam_SortByTypes.NumField1), Long)
            End If

            ' For an existing transaction this loads its stored reading and overwrites the values
            ' in place, so the reading keeps its ID; False means the fleet offset could not be
            ' obtained and no reading will be written.
            bFillOdometer = PopulateReading(typTMS_FuelTransaction, typOdometerReading, typConnection)
            Dim iActualOdo As Integer

            ' With an offset the adjusted figure is used, e.g. indicated 120000 plus offset 350
            ' gives 120350; without a reading the indicated figure stands in as the actual one.
            If bFillOdometer Then
                iActualOdo = typOdometerReading.ActualOdomKms
            Else
                iActualOdo = typTMS_FuelTransaction.IndicatedOdomKms
            End If

            ' Must run before the UPDATE text is built, since GetSQL_Update_TMS_FuelTransaction
            ' writes the DistanceTravelled value this sets on the object.
            PopulateDistanceTravelled(typTMS_FuelTransaction, iActualOdo, typConnection)

            ' The row's ActualOdomKms column takes whatever the object already holds; the
            ' offset-adjusted value only goes into the odometer reading.
            strSQL = GetSQL_Update_TMS_FuelTransaction(typTMS_FuelTransaction, typConnection)
            ' When bDoNoCommit is True the caller owns the open transaction, so this method
            ' neither begins, commits nor rolls back.
            If Not bDoNoCommit Then
                bSuccess = typConnection.dbcConnector.BeginTransaction()
                If Not bSuccess Then Return False
            End If
            ' The row update, the reading write and the next-distance update all go through
            ' ExecTransaction, so they succeed or fail as one unit.
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bSuccess Then
                If bFillOdometer Then
                    ' An ID of 0 means no stored reading was loaded for this transaction and
                    ' reading type, so a new one is inserted; otherwise the loaded reading is
                    ' updated.
                    If typOdometerReading.ID = 0 Then
                        bSuccess = clsOdometerReading.InsertTMS_OdometerReading(typOdometerReading, typConnection, True, False)
                    Else
                        bSuccess = clsOdometerReading.UpdateTMS_OdometerReading(typOdometerReading, typConnection, True)
                    End If
                End If
            End If

            If bSuccess Then
                ' The next transaction's distance is measured from this one's actual odometer, so
                ' changing this reading or its date changes that distance too.
                bSuccess = UpdateNextDistTravelled(typTMS_FuelTransaction, iActualOdo, typConnection)
            End If

            ' Returns without commit or rollback, so the caller must roll back itself when this
            ' returns False.
            If bDoNoCommit Then
                Return bSuccess
            End If

            ' A failure at any earlier step, or in the commit itself, rolls back the whole
            ' transaction and reports the connector's last error.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    'Update the distance travelled on the next fuel transaction after the updated fuel transaction
    Public Shared Function UpdateNextDistTravelled(ByRef typFuelTransaction As cls_TMS_FuelTransaction, iActualOdo As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        ' Left False when an exception stops the statement from running.
        Dim bSuccess As Boolean

        Try
            Dim strSQL As String = ""

            ' A cancelled transaction is excluded from distance chains, so it returns True without
            ' touching the following transaction.
            If typFuelTransaction.StatusID = typFuelTransaction._CancelledStatusID Then Return True

            ' The later transaction's distance becomes its own reading minus this one's actual
            ' odometer, e.g. 120900 minus 120350 gives 550.
            strSQL = "UPDATE  TMS_FuelTransaction SET DistanceTravelled = TMS_OdometerReading.ActualOdomKms -"
            strSQL &= " " & iActualOdo
            strSQL &= " FROM TMS_FuelTransaction "
            strSQL &= " INNER JOIN TMS_OdometerReading ON TMS_OdometerReading.ReferenceID = TMS_FuelTransaction.ID "
            strSQL &= " AND TMS_OdometerReading.TypeID = " & typFuelTransaction._OdoReadingTypeID
            ' The next transaction is the same fleet's earliest reading dated after TransDate,
            ' skipping this transaction and cancelled ones, with the lower ID taken on a tie.
            ' Readings on the same date count as later only when their ID is higher. If none
            ' matches, no row is changed.
            strSQL &= " WHERE TMS_FuelTransaction.ID = ( "
            strSQL &= "    SELECT TOP 1 TMS_FuelTransaction.ID "
            strSQL &= "    FROM TMS_FuelTransaction "
            strSQL &= "    INNER JOIN TMS_OdometerReading ON TMS_OdometerReading.ReferenceID = TMS_FuelTransaction.ID "
            strSQL &= "    AND TMS_OdometerReading.TypeID = " & typFuelTransaction._OdoReadingTypeID
            strSQL &= "    WHERE TMS_FuelTransaction.FleetID = " & typFuelTransaction.FleetID
            ' The reading's ReadDate is compared with this transaction's TransDate, which works
            ' because PopulateReading copies TransDate into ReadDate.
            strSQL &= "    AND (TMS_OdometerReading.ReadDate > " & typConnection.dbcConnector.Date2SQL(typFuelTransaction.TransDate)
            strSQL &= "    OR (TMS_OdometerReading.ReadDate = " & typConnection.dbcConnector.Date2SQL(typFuelTransaction.TransDate)
            strSQL &= "    AND TMS_FuelTransaction.ID > " & typFuelTransaction.ID & ")) "
            strSQL &= "    AND TMS_FuelTransaction.ID <> " & typFuelTransaction.ID
            strSQL &= "    AND TMS_FuelTransaction.StatusID <> " & typFuelTransaction._CancelledStatusID
            strSQL &= "    ORDER BY TMS_OdometerReading.ReadDate ASC, TMS_FuelTransaction.ID ASC "
            strSQL &= " )"

            ' Runs inside the transaction already opened by the insert or update, or by their
            ' caller.
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>Inserts a record from data held in the object into the database.</summary>
    ''' <param name="typTMS_FuelTransaction">An object of type cls_TMS_FuelTransaction holding the relevant data.</param>
    ''' <param name="lFuelTransactionID">Holds the FuelTransaction ID which can be used in calling functions to update Global_References</param>
    ''' <returns>A boolean indicating whether or not the insert succeeded.</returns>
    Public Shared Function InsertTMS_FuelTransaction(ByVal typTMS_FuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars,
                                              Optional ByRef lFuelTransactionID As Long = 0,
                                              Optional bDoNotCommit As Boolean = False) As Boolean
        ' Stays False if an exception is thrown before any step has succeeded.
        Dim bSuccess As Boolean = False

        Try
            Dim strSQL As String = ""
            Dim typOdometerReading As New cls_TMS_OdometerReading
            Dim bFillOdometer As Boolean

            ' The reading type is resolved and cached exactly as in UpdateTMS_FuelTransaction.
            If typTMS_FuelTransaction._OdoReadingTypeID = 0 Then
                typTMS_FuelTransaction._OdoReadingTypeID = CType(typConnection.prmParameters.GetParamID("ODOMETER_READ_TYPE",
                            ManageParameters.SearchParam_Types.NumField1, CStr(eOdomReadingType.Other), ManageParameters.SearchParam_SortByTypes.NumField1), Long)
            End If

            ' A new transaction has ID 0, so PopulateReading fills the blank reading created above
            ' instead of loading one, and its ReferenceID stays 0 until the row exists.
            bFillOdometer = PopulateReading(typTMS_FuelTransaction, typOdometerReading, typConnection)
            Dim iActualOdo As Integer

            If bFillOdometer Then
                iActualOdo = typOdometerReading.ActualOdomKms
            Else
                iActualOdo = typTMS_FuelTransaction.IndicatedOdomKms
            End If

            ' With ID 0 the same-date tie-break is omitted, so every earlier same-fleet
            ' transaction on the same date counts as a possible predecessor.
            PopulateDistanceTravelled(typTMS_FuelTransaction, iActualOdo, typConnection)

            ' Builds a single batch that declares @TransactionNo and sets it from the
            ' number-generation SQL, so the INSERT's TransNumber comes from the database and the
            ' object's TransNumber is not used.
            strSQL = " DECLARE @TransactionNo AS nvarchar(250) "
            strSQL &= " SET @TransactionNo = ("
            strSQL &= clsCommonFunctions.GenerateNumber(typConnection, "FUEL_TRANSACTION", "", "", False, "", 0, False)
            strSQL &= " ) "
            strSQL &= " DECLARE @FuelTransactionID AS BigInt "
            strSQL &= GetSQL_Insert_TMS_FuelTransaction(typTMS_FuelTransaction, typConnection)
            ' The new identity is read back through dbcConnector.Identity below, not through
            ' @FuelTransactionID.
            strSQL &= " SET @FuelTransactionID = @@IDENTITY "

            If Not bDoNotCommit Then
                bSuccess = typConnection.dbcConnector.BeginTransaction()
                If Not bSuccess Then Return False
            End If

            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bSuccess Then
                ' The generated ID is written back to the caller's object and to the ByRef
                ' lFuelTransactionID so later steps and the caller can use it.
                typTMS_FuelTransaction.ID = typConnection.dbcConnector.Identity
                lFuelTransactionID = typTMS_FuelTransaction.ID

                If bFillOdometer Then
                    ' The reading can only point at the transaction once its identity is known, so
                    ' ReferenceID is set here rather than in PopulateReading.
                    typOdometerReading.ReferenceID = typTMS_FuelTransaction.ID
                    bSuccess = clsOdometerReading.InsertTMS_OdometerReading(typOdometerReading, typConnection, True, False)
                End If
            End If

            If bSuccess Then
                ' A back-dated insert falls between two existing transactions, so the later one's
                ' distance must be recomputed from this odometer.
                bSuccess = UpdateNextDistTravelled(typTMS_FuelTransaction, iActualOdo, typConnection)
            End If

            ' Same contract as in UpdateTMS_FuelTransaction: the caller commits or rolls back.
            If bDoNotCommit Then
                Return bSuccess
            End If

            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Any failed step, including the commit, rolls back the batch and the reading together
            ' and reports the connector's last error.
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' typOdometerReading is ByRef because a stored reading loaded here replaces the caller's
    ''' object, which is then filled in place.
    ''' </summary>
    Private Shared Function PopulateReading(typTMS_FuelTransaction As cls_TMS_FuelTransaction, ByRef typOdometerReading As cls_TMS_OdometerReading, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            ' Only an existing transaction can have a stored reading; the lookup matches both the
            ' transaction ID and the reading type.
            If typTMS_FuelTransaction.ID > 0 Then
                strSQL = " WHERE ReferenceID = " & typTMS_FuelTransaction.ID
                strSQL &= " AND TypeID = " & typTMS_FuelTransaction._OdoReadingTypeID
                typOdometerReading = clsOdometerReading.GetTMS_OdometerReading(strSQL, typConnection)
            End If
            Dim iOffset As Integer
            ' The offset depends on the fleet and the transaction date; if it cannot be obtained
            ' the reading is left untouched and False tells the caller to use the indicated
            ' odometer.
            If Not clsOdometer.GetOffset(typTMS_FuelTransaction.FleetID, typTMS_FuelTransaction.TransDate, iOffset, typConnection) Then
                Return False
            End If
            With typTMS_FuelTransaction
                ' DateEntered is reset to the current time on every save, updates included.
                typOdometerReading.DateEntered = Now
                typOdometerReading.ReadDate = .TransDate
                typOdometerReading.IndicatedOdomKms = .IndicatedOdomKms
                ' The actual odometer is the indicated one corrected by the fleet offset, e.g.
                ' 98000 with an offset of -500 gives 97500.
                typOdometerReading.ActualOdomKms = .IndicatedOdomKms + iOffset
                typOdometerReading.FleetID = .FleetID
                typOdometerReading.TypeID = typTMS_FuelTransaction._OdoReadingTypeID
                ' On an insert this is still 0; InsertTMS_FuelTransaction sets it again after the
                ' row is created.
                typOdometerReading.ReferenceID = .ID
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception is treated like a missing offset, so the caller falls back to the
            ' indicated odometer and writes no reading.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Finds the actual odometer of the same fleet's previous non-cancelled transaction and sets
    ''' DistanceTravelled to the difference; with no predecessor the field keeps the value it
    ''' already had.
    ''' </summary>
    Public Shared Sub PopulateDistanceTravelled(typFuelTransaction As cls_TMS_FuelTransaction, iActualOdo As Integer, ByVal typConnection As clsConnectionVars)

        Try
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet
            Dim iResult As TrueFalseErrorType
            Dim drwDatarow As DataRow

            'Compare current odo with last fuel transaction by same fleet with an earlier date, or the same date and an ID earlier than the current ID.
            strSQL = "SELECT TOP 1 TMS_OdometerReading.ActualOdomKms FROM TMS_FuelTransaction "
            strSQL &= " INNER JOIN TMS_OdometerReading ON TMS_OdometerReading.ReferenceID = TMS_FuelTransaction.ID "
            ' Only readings of the cached fuel reading type are joined, so readings of other types
            ' never act as predecessors.
            strSQL &= " AND TMS_OdometerReading.TypeID = " & typFuelTransaction._OdoReadingTypeID
            strSQL &= " WHERE TMS_FuelTransaction.FleetID = " & typFuelTransaction.FleetID
            strSQL &= " AND (TMS_OdometerReading.ReadDate < " & typConnection.dbcConnector.Date2SQL(typFuelTransaction.TransDate)
            strSQL &= " OR (TMS_OdometerReading.ReadDate = " & typConnection.dbcConnector.Date2SQL(typFuelTransaction.TransDate)
            ' For a saved transaction a same-date reading counts only if its transaction ID is
            ' lower; for a new one (ID 0) every same-date reading counts.
            If typFuelTransaction.ID > 0 Then
                strSQL &= " AND TMS_FuelTransaction.ID < " & typFuelTransaction.ID
            End If
            ' Closes the inner same-date group and then the outer OR group, whichever form the ID
            ' condition took.
            strSQL &= " )"
            strSQL &= " ) "
            ' Keeps the transaction's own stored reading out of the search, since on an update it
            ' has the same date.
            strSQL &= " AND TMS_FuelTransaction.ID <> " & typFuelTransaction.ID
            strSQL &= " AND TMS_FuelTransaction.StatusID <> " & typFuelTransaction._CancelledStatusID
            ' Latest date first, then highest ID, so TOP 1 is the nearest predecessor.
            strSQL &= " ORDER BY TMS_OdometerReading.ReadDate DESC, TMS_FuelTransaction.ID DESC"

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            iResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If iResult <> TrueFalseErrorType.Error Then
                ' An empty result means no predecessor, so the method leaves DistanceTravelled
                ' unchanged.
                If iResult <> TrueFalseErrorType.False Then Exit Try

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            drwDatarow = dtsDataset.Tables(0).Rows(0)
            ' DataRow column lookup ignores case, so ActualOdomKMs finds ActualOdomKms; e.g.
            ' 120350 minus a previous 119800 gives 550, and a lower current reading gives a
            ' negative distance.
            typFuelTransaction.DistanceTravelled = CInt(iActualOdo - drwDatarow("ActualOdomKMs"))

            drwDatarow = Nothing

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetSQL_Insert_TMS_FuelTransaction(typTMS_FuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            With typTMS_FuelTransaction
                strSQL = " INSERT INTO [TMS_FuelTransaction] "
                strSQL &= " ( "
                strSQL &= "  [TransNumber] "
                strSQL &= ", [TypeID] "
                strSQL &= ", [TransDate] "
                strSQL &= ", [PaymentTypeID] "
                strSQL &= ", [AccountCardID] "
                strSQL &= ", [LocationID] "
                strSQL &= ", [LocationDesc] "
                strSQL &= ", [DepotID] "
                strSQL &= ", [RefNumber] "
                strSQL &= ", [DriverID] "
                strSQL &= ", [FleetID] "
                strSQL &= ", [ManifestID] "
                strSQL &= ", [ManifestJobType] "
                strSQL &= ", [IndicatedOdomKms] "
                strSQL &= ", [ActualOdomKms] "
                strSQL &= ", [DistanceTravelled] "
                strSQL &= ", [FuelTypeID] "
                strSQL &= ", [Litres] "
                strSQL &= ", [Price] "
                strSQL &= ", [Discount] "
                strSQL &= ", [Rebate] "
                strSQL &= ", [TransFee] "
                strSQL &= ", [TotalPrice] "
                strSQL &= ", [Comment] "
                strSQL &= ", [Validated] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [StatusID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  @TransactionNo "
                strSQL &= ", " & .TypeID
                ' Dates and text go through Date2SQL and Str2SQL, while IDs and amounts are
                ' concatenated using their default string conversion.
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TransDate)
                strSQL &= ", " & .PaymentTypeID
                strSQL &= ", " & .AccountCardID
                strSQL &= ", " & .LocationID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LocationDesc)
                strSQL &= ", " & .DepotID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RefNumber)
                strSQL &= ", " & .DriverID
                strSQL &= ", " & .FleetID
                strSQL &= ", " & .ManifestID
                strSQL &= ", " & CInt(.ManifestJobType)
                strSQL &= ", " & .IndicatedOdomKms
                strSQL &= ", " & .ActualOdomKms
                strSQL &= ", " & .DistanceTravelled
                strSQL &= ", " & .FuelTypeID
                strSQL &= ", " & .Litres
                strSQL &= ", " & .Price
                strSQL &= ", " & .Discount
                strSQL &= ", " & .Rebate
                strSQL &= ", " & .TransFee
                strSQL &= ", " & .TotalPrice
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL &= ", " & .Validated
                ' LastUpdated is set by the database clock on insert, whatever the object holds.
                strSQL &= ", getdate() "
                strSQL &= ", " & .StatusID
                strSQL &= " ) "
            End With
        Catch exError As Exception
            ' On an exception the returned text becomes a LogCriticalError call naming this
            ' method, so whatever executes it runs that procedure instead of an insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Rewrites every column of the row with the matching ID, so any field left unset on the object
    ''' overwrites the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_FuelTransaction(typTMS_FuelTransaction As cls_TMS_FuelTransaction, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_FuelTransaction
                strSQL = " UPDATE [TMS_FuelTransaction] "
                strSQL &= " SET "
                strSQL &= " [TransNumber] = " & typConnection.dbcConnector.Str2SQL(.TransNumber) & ", "
                strSQL &= " [TypeID] = " & .TypeID & ", "
                strSQL &= " [TransDate] = " & typConnection.dbcConnector.Date2SQL(.TransDate) & ", "
                strSQL &= " [PaymentTypeID] = " & .PaymentTypeID & ", "
                strSQL &= " [AccountCardID] = " & .AccountCardID & ", "
                strSQL &= " [LocationID] = " & .LocationID & ", "
                strSQL &= " [LocationDesc] = " & typConnection.dbcConnector.Str2SQL(.LocationDesc) & ", "
                strSQL &= " [DepotID] = " & .DepotID & ", "
                strSQL &= " [RefNumber] = " & typConnection.dbcConnector.Str2SQL(.RefNumber) & ", "
                strSQL &= " [DriverID] = " & .DriverID & ", "
                strSQL &= " [FleetID] = " & .FleetID & ", "
                strSQL &= " [ManifestID] = " & .ManifestID & ", "
                strSQL &= " [ManifestJobType] = " & CInt(.ManifestJobType) & ", "
                strSQL &= " [IndicatedOdomKms] = " & .IndicatedOdomKms & ", "
                strSQL &= " [ActualOdomKms] = " & .ActualOdomKms & ", "
                strSQL &= " [DistanceTravelled] = " & .DistanceTravelled & ", "
                strSQL &= " [FuelTypeID] = " & .FuelTypeID & ", "
                strSQL &= " [Litres] = " & .Litres & ", "
                strSQL &= " [Price] = " & .Price & ", "
                strSQL &= " [Discount] = " & .Discount & ", "
                strSQL &= " [Rebate] = " & .Rebate & ", "
                strSQL &= " [TransFee] = " & .TransFee & ", "
                strSQL &= " [TotalPrice] = " & .TotalPrice & ", "
                strSQL &= " [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment) & ", "
                strSQL &= " [Validated] = " & .Validated & ", "
                ' Unlike the insert, LastUpdated here takes the object's own value rather than the
                ' database clock.
                strSQL &= " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & ", "
                strSQL &= " [StatusID] = " & .StatusID & " "
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch exError As Exception
            ' Same fallback as the insert builder: the caller receives a LogCriticalError call
            ' instead of the UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and a
    ''' keyword such as WHERE; the selected column names are the ones Populate_TMS_FuelTransaction
    ''' reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_FuelTransaction(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [TransNumber] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [TransDate] "
            strSQL &= ", [PaymentTypeID] "
            strSQL &= ", [AccountCardID] "
            strSQL &= ", [LocationID] "
            strSQL &= ", [LocationDesc] "
            strSQL &= ", [DepotID] "
            strSQL &= ", [RefNumber] "
            strSQL &= ", [DriverID] "
            strSQL &= ", [FleetID] "
            strSQL &= ", [ManifestID] "
            strSQL &= ", [ManifestJobType] "
            strSQL &= ", [IndicatedOdomKms] "
            strSQL &= ", [ActualOdomKms] "
            strSQL &= ", [DistanceTravelled] "
            strSQL &= ", [FuelTypeID] "
            strSQL &= ", [Litres] "
            strSQL &= ", [Price] "
            strSQL &= ", [Discount] "
            strSQL &= ", [Rebate] "
            strSQL &= ", [TransFee] "
            strSQL &= ", [TotalPrice] "
            strSQL &= ", [Comment] "
            strSQL &= ", [Validated] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [StatusID] "
            strSQL &= " FROM [TMS_FuelTransaction] "
            strSQL &= sCondition

        Catch exError As Exception
            ' Same LogCriticalError fallback as the other SQL builders.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>Retrieves a fully populated cls_TMS_FuelTransaction object from the database.</summary>
    ''' <param name="lTMS_FuelTransactionID">The ID of the record on the database.</param>
    ''' <returns>A cls_TMS_FuelTransaction object with the relevant data.</returns>
    Public Shared Function GetTMS_FuelTransaction(ByVal lTMS_FuelTransactionID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_FuelTransaction
        ' A thin wrapper that turns the ID into a WHERE clause for the string overload, so both
        ' overloads return the same fully described object.
        Dim typTMS_FuelTransaction As New cls_TMS_FuelTransaction

        Try
            typTMS_FuelTransaction = GetTMS_FuelTransaction(" WHERE [ID] = " & lTMS_FuelTransactionID, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_FuelTransaction
    End Function

    '''<summary>Retrieves a fully populated cls_TMS_FuelTransaction object from the database.</summary>
    '''<param name="sSearchClause">The clause to use when searching for the relevant record.</param>
    '''<returns>A cls_TMS_FuelTransaction object with the relevant data.</returns>
    Public Shared Function GetTMS_FuelTransaction(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_FuelTransaction
        ' Only row 0 of the result is mapped, so a search clause matching several rows silently
        ' uses the first one the database returns.
        Dim typTMS_FuelTransaction As New cls_TMS_FuelTransaction

        Try
            Dim StrSQL As String = ""

            StrSQL = GetSQL_TMS_FuelTransaction(sSearchClause, typConnection)
            typTMS_FuelTransaction = Populate_TMS_FuelTransaction(typConnection.dbcConnector.GetDataSet(StrSQL), typConnection, 0)

            ' Each lookup below catches its own errors, so one failed lookup leaves its code and
            ' description blank while the rest still run; when no row matched they run against the
            ' object's default IDs.
            PopulateTransactionType(typTMS_FuelTransaction, typConnection)
            PopulateLocation(typTMS_FuelTransaction, typConnection)
            PopulateDepot(typTMS_FuelTransaction, typConnection)
            PopulateDriver(typTMS_FuelTransaction, typConnection)
            PopulateFleet(typTMS_FuelTransaction, typConnection)
            PopulateFuelType(typTMS_FuelTransaction, typConnection)
            PopulatePaymentType(typTMS_FuelTransaction, typConnection)
            PopulateStatus(typTMS_FuelTransaction, typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_FuelTransaction
    End Function

#End Region

#End Region

#Region " iGetDetails Implementation "
    ''' <summary>
    ''' Implements iGetDetails as an instance method by delegating to CommonGetDetails, naming
    ''' TMS_FuelTransaction as the table and TransNumber as the code column, so lookups resolve
    ''' between an ID and a transaction number.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
        sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Dim clsGet As New CommonGetDetails(chlHandler)

        'The table to get the details from and the field containing the code
        Return clsGet.GenericGetDetails(lID, sCode, sDescription, sSearch1, sSearch2, eSearch, "[TMS_FuelTransaction]", "TransNumber", "", "", "", "", "", False)
    End Function
#End Region

End Class
