' Loads, saves and builds SQL for rows of the TMS_Tyre table, mapping them to and from
' cls_TMS_Tyre objects. To read a tyre, GetTMS_Tyre builds a SELECT with GetSQL_TMS_Tyre, gets a
' dataset through the connection's connector and turns the row into an object with
' Populate_TMS_Tyre. The Populate* helpers then look up the tyre type, depot, fleet and parameter
' entries by the loaded IDs and fill the display fields. Writing builds INSERT or UPDATE text in
' the GetSQL_* functions and runs it through the connector, and InsertTMS_Tyre puts the insert and
' an optional stock adjustment inside one transaction. The remaining GetSQL_* functions only
' return statement text for movement, retread and odometer changes, which callers run themselves.
' Exceptions go to the connection's error handler and are not rethrown, so callers get a default
' object, False, or a LogCriticalError statement instead.
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports ICS_Security
Imports AdvancedTextBox
Imports ManageParameters
Imports CommonLibrary

''' <summary>
''' Every member except GetDetails is Shared and takes a clsConnectionVars, which supplies the
''' connector (dbcConnector), the error handler (chlHandler) and the parameter lists
''' (prmParameters); GetDetails is the one instance member and is reached through iGetDetails with
''' its own handler.
''' </summary>
Public Class clsTyre
    Implements iGetDetails

    ''' <summary>
    ''' Fills the tyre's type code, type description and manufacturer from the TMS_TyreType row
    ''' whose ID equals typTyre.TypeID. PopulateManufacturer has to run before
    ''' _ManufacturerDescription is read, because that call is what loads the manufacturer onto the
    ''' type object. If an exception occurs, it is logged and the tyre keeps whatever display fields
    ''' were already set.
    ''' </summary>
    Public Shared Sub PopulateType(ByVal typTyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            ' TypeID is joined into the WHERE clause as a number, so the caller must have loaded
            ' TypeID first, for example through Populate_TMS_Tyre.
            sSQL = clsTyreType.GetSQL_TMS_TyreType(" WHERE ID = " & typTyre.TypeID, typConnection)

            Dim typTyreType As cls_TMS_TyreType = clsTyreType.Populate_TMS_TyreType(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            clsTyreType.PopulateManufacturer(typTyreType, typConnection)

            typTyre._TypeCode = typTyreType.Code
            typTyre._TypeDescription = typTyreType.Description
            typTyre._TyreManufacturer = typTyreType._ManufacturerDescription

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the fleet row by CurrentFleetID and stores its FleetNo as the tyre's fleet code and
    ''' its RegistrationNo as the fleet description. These are the values shown for the fleet the
    ''' tyre is currently on.
    ''' </summary>
    Public Shared Sub PopulateCurrentFleet(ByVal typTyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            sSQL = clsFleet.GetSQL_Fleet(" WHERE ID = " & typTyre.CurrentFleetID, typConnection)

            Dim typFleet As cls_Fleet = clsFleet.Populate_Fleet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            typTyre._CurrentFleetCode = typFleet.FleetNo
            typTyre._CurrentFleetDescription = typFleet.RegistrationNo
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the TMS_Depot row by CurrentLocationID and copies the depot's Code and Name into
    ''' the tyre's location code and description fields.
    ''' </summary>
    Public Shared Sub PopulateCurrentLocation(ByVal typTyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars)
        Try
            Dim typLocation As cls_TMS_Depot
            Dim sSQL As String = ""
            sSQL = clsTMS_Depot.GetSQL_TMS_Depot(" WHERE ID = " & typTyre.CurrentLocationID, typConnection)

            typLocation = clsTMS_Depot.Populate_TMS_Depot(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            typTyre._CurrentLocationCode = typLocation.Code
            typTyre._CurrentLocationDescription = typLocation.Name
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the retire reason from the in-memory parameter set under the group
    ''' "TYRE_RETIRE_REASON", using RetireReasonID as the key. No query is built here, so the result
    ''' depends on what prmParameters already holds.
    ''' </summary>
    Public Shared Sub PopulateRetireReason(ByVal typTyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars)
        Try
            Dim typRetireReason As cls_Param = typConnection.prmParameters.GetParamClass("TYRE_RETIRE_REASON", typTyre.RetireReasonID)
            typTyre._RetireReasonCode = typRetireReason.Code
            typTyre._RetireReasonDescription = typRetireReason.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like PopulateRetireReason, but reads the "TYRE_MISC_NOTES" parameter group with
    ''' MiscNotesID as the key.
    ''' </summary>
    Public Shared Sub PopulateMiscNotes(ByVal typTyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars)
        Try
            Dim typMiscNotes As cls_Param = typConnection.prmParameters.GetParamClass("TYRE_MISC_NOTES", typTyre.MiscNotesID)
            typTyre._MiscNotesCode = typMiscNotes.Code
            typTyre._MiscNotesDescription = typMiscNotes.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

#Region " Populate TMS_Tyre "

    ''' <summary>
    ''' Turns row lRow (default 0, the first row) of the dataset's first table into a cls_TMS_Tyre.
    ''' DatasetIsEmpty returns one of three values. Error is logged, False means rows exist and the
    ''' object is filled, and True (empty) falls through with nothing assigned. The object is
    ''' created before the Try, so the caller gets a non-Nothing object in every case, with default
    ''' field values when nothing was read.
    ''' </summary>
    Public Shared Function Populate_TMS_Tyre(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Tyre

        Dim typTMS_Tyre As New cls_TMS_Tyre									'Create a new TMS_Tyre object.

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)       'Test the result of DatasetIsEmpty.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                Case DBConnector.TrueFalseErrorType.False
                    ' Columns are read by name, so the column order of the SELECT in
                    ' GetSQL_TMS_Tyre does not matter here, but every name used must be present in
                    ' it.
                    With dtsDataset.Tables(0).Rows(lRow)							'Create a temporary DataRow object.
                        typTMS_Tyre.ID = .Item("ID")
                        ' Text columns go through ToString, so a NULL in the database becomes an
                        ' empty string rather than raising an error.
                        typTMS_Tyre.TyreNumber = .Item("TyreNumber").ToString
                        typTMS_Tyre.BatchNumber = .Item("BatchNumber").ToString
                        typTMS_Tyre.BarCode = .Item("BarCode").ToString
                        typTMS_Tyre.SerialNumber = .Item("SerialNumber").ToString
                        ' Numeric columns are assigned directly with no DBNull check. If one of
                        ' them is NULL, the assignment throws, the remaining fields stay at their
                        ' defaults, and the catch below logs the error and returns the partly
                        ' filled object.
                        typTMS_Tyre.TypeID = .Item("TypeID")
                        typTMS_Tyre.CaseExpectedRetreads = .Item("CaseExpectedRetreads")
                        typTMS_Tyre.CaseActualRetreads = .Item("CaseActualRetreads")
                        typTMS_Tyre.CaseProposedKms = .Item("CaseProposedKms")
                        typTMS_Tyre.CaseAccumulatedKms = .Item("CaseAccumulatedKms")
                        typTMS_Tyre.RetreadProposedKms = .Item("RetreadProposedKms")
                        typTMS_Tyre.RetreadActualKms = .Item("RetreadActualKms")
                        typTMS_Tyre.CurrentTreadDepth = .Item("CurrentTreadDepth")
                        typTMS_Tyre.PurchaseCost = .Item("PurchaseCost")
                        typTMS_Tyre.TotalCost = .Item("TotalCost")
                        typTMS_Tyre.CurrentFleetID = .Item("CurrentFleetID")
                        typTMS_Tyre.CurrentLocationID = .Item("CurrentLocationID")
                        typTMS_Tyre.CurrentPosition = .Item("CurrentPosition")
                        typTMS_Tyre.PreviousFleetID = .Item("PreviousFleetID")
                        typTMS_Tyre.PreviousPosition = .Item("PreviousPosition")
                        ' Nullable date columns are copied only when they are not NULL; otherwise
                        ' the property keeps whatever value cls_TMS_Tyre gives it by default.
                        If IsDBNull(.Item("PurchaseDate")) = False Then typTMS_Tyre.PurchaseDate = .Item("PurchaseDate")
                        If IsDBNull(.Item("LastInspectionDate")) = False Then typTMS_Tyre.LastInspectionDate = .Item("LastInspectionDate")
                        typTMS_Tyre.InspectionFreqDays = .Item("InspectionFreqDays")
                        If IsDBNull(.Item("RetireDate")) = False Then typTMS_Tyre.RetireDate = .Item("RetireDate")
                        typTMS_Tyre.RetireReasonID = .Item("RetireReasonID")
                        typTMS_Tyre.MiscNotesID = .Item("MiscNotesID")
                        typTMS_Tyre.Branded = .Item("Branded")
                        typTMS_Tyre.Notes = .Item("Notes").ToString
                        If IsDBNull(.Item("LastUpdated")) = False Then typTMS_Tyre.LastUpdated = .Item("LastUpdated")
                        If IsDBNull(.Item("EnteredDate")) = False Then typTMS_Tyre.EnteredDate = .Item("EnteredDate")
                        typTMS_Tyre.CurrentMovement = .Item("CurrentMovement")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typTMS_Tyre														'Return the now completed object.

    End Function

#End Region

#Region " UPDATE SQL for TMS_Tyre "

    ''' <summary>
    ''' Saves every editable column of an existing tyre with one ExecSQL call, outside any
    ''' transaction. It returns True only when the connector reports success; a failed execution is
    ''' reported with the connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateTMS_Tyre(ByVal typTMS_Tyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False																		'Set the completion flag to a default value of false.

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_Tyre(typTMS_Tyre, typConnection)							'Call the function that generates the SQL needed to update the existing record in the database.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then										'Update the existing record using the above SQL statement. If the result of the operation is TRUE...
                bOK = True																					'Set the completion flag to a value of true.
            Else																						'Else, if the result of the operation is FALSE...
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)																			'Raise an error.
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK                                                                                      'Return the now completed flag.

    End Function

#End Region

#Region " INSERT SQL for TMS_Tyre "

    ''' <summary>
    ''' Inserts a new tyre and, when one is attached, its stock transaction. The steps run in order:
    ''' begin, insert, optional stock adjustment, then commit or roll back. If BeginTransaction
    ''' fails, Exit Function returns the Boolean default of False before any SQL runs.
    ''' </summary>
    Public Shared Function InsertTMS_Tyre(ByVal typTMS_Tyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False																		'Set the completion flag to a default value of false.

        Try
            Dim sSQL As String = ""

            bOK = typConnection.dbcConnector.BeginTransaction
            If bOK = False Then Exit Function

            sSQL = GetSQL_Insert_TMS_Tyre(typTMS_Tyre, typConnection)							'Call the function that generates the SQL needed to add a new record to the database.
            ' ExecTransaction runs the INSERT on the transaction opened above, so nothing is
            ' permanent until CommitTransaction succeeds.
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)										'Add the new record using the above SQL statement.
            ' A stock adjustment is saved only when the tyre's StockTransaction has a ProductID
            ' greater than zero. It is passed as a single-element array, and this happens before
            ' the commit step below.
            If typTMS_Tyre.StockTransaction.ProductID > 0 Then
                bOK = clsStockAdjustment.SaveStockAdjustment(
                        New cls_WMS_StockTransaction() {typTMS_Tyre.StockTransaction}, typConnection,
                        False, Nothing, "", True, True)
            End If

            ' The commit is attempted only while bOK is still True; its own result replaces bOK,
            ' so a failed commit also leads to the rollback below.
            If bOK = True Then																			'If the result of the operation is TRUE...
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            ' Any False result, from the insert, the stock adjustment or the commit, rolls the
            ' transaction back. The connector's exception is reported only when one has been
            ' recorded, so a failure with no stored exception rolls back without logging.
            If bOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK                                                                                      'Return the now completed flag.

    End Function

    ''' <summary>
    ''' Builds the INSERT for a new tyre. The column list and the VALUES list are positional and
    ''' must stay in the same order; there are 30 of each. ID is not listed, so the row's ID is not
    ''' taken from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Tyre(ByVal typTMS_Tyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTMS_Tyre
                sSQL = " INSERT INTO [TMS_Tyre] "

                sSQL &= " ( "
                sSQL &= "  [TyreNumber] "
                sSQL &= ", [SerialNumber] "
                sSQL &= ", [BatchNumber] "
                sSQL &= ", [BarCode] "
                sSQL &= ", [TypeID] "
                sSQL &= ", [CaseExpectedRetreads] "
                sSQL &= ", [CaseActualRetreads] "
                sSQL &= ", [CaseProposedKms] "
                sSQL &= ", [CaseAccumulatedKms] "
                sSQL &= ", [RetreadProposedKms] "
                sSQL &= ", [RetreadActualKms] "
                sSQL &= ", [CurrentTreadDepth] "
                sSQL &= ", [PurchaseCost] "
                sSQL &= ", [TotalCost] "
                sSQL &= ", [PurchaseDate] "
                sSQL &= ", [CurrentFleetID] "
                sSQL &= ", [CurrentLocationID] "
                sSQL &= ", [CurrentPosition] "
                sSQL &= ", [LastInspectionDate] "
                sSQL &= ", [InspectionFreqDays] "
                sSQL &= ", [RetireDate] "
                sSQL &= ", [RetireReasonID] "
                sSQL &= ", [MiscNotesID] "
                sSQL &= ", [Branded] "
                sSQL &= ", [Notes] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [CurrentMovement] "
                sSQL &= ", [PreviousFleetID] "
                sSQL &= ", [PreviousPosition] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Strings are passed through Str2SQL and dates through Date2SQL on the connector
                ' before concatenation; numeric and Boolean properties are appended using VB's
                ' default conversion to text.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.TyreNumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialNumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BatchNumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BarCode)
                sSQL &= ", " & .TypeID
                sSQL &= ", " & .CaseExpectedRetreads
                sSQL &= ", " & .CaseActualRetreads
                sSQL &= ", " & .CaseProposedKms
                sSQL &= ", " & .CaseAccumulatedKms
                sSQL &= ", " & .RetreadProposedKms
                sSQL &= ", " & .RetreadActualKms
                sSQL &= ", " & .CurrentTreadDepth
                sSQL &= ", " & .PurchaseCost
                sSQL &= ", " & .TotalCost
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", " & .CurrentFleetID
                sSQL &= ", " & .CurrentLocationID
                sSQL &= ", " & .CurrentPosition
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastInspectionDate)
                sSQL &= ", " & .InspectionFreqDays
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.RetireDate)
                sSQL &= ", " & .RetireReasonID
                sSQL &= ", " & .MiscNotesID
                sSQL &= ", " & .Branded
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                ' EnteredDate is set from the server clock with getdate() rather than from the
                ' object's EnteredDate.
                sSQL &= ", " & "getdate() "
                sSQL &= ", " & .CurrentMovement
                ' PreviousFleetID and PreviousPosition are both written as 0 for a new tyre,
                ' whatever the object holds.
                sSQL &= ", " & "0 "
                sSQL &= ", " & "0 "
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On an exception, the returned text is replaced with a call to LogCriticalError that
            ' names this method. A caller that runs the result therefore runs that procedure
            ' instead of a half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites all stored columns except ID, LastUpdated, EnteredDate and
    ''' CurrentMovement, matched on the object's ID. Because every listed column is written, the
    ''' object must be fully loaded first, or unloaded fields will overwrite the stored values with
    ''' their defaults.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Tyre(ByVal typTMS_Tyre As cls_TMS_Tyre, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTMS_Tyre
                sSQL = " UPDATE [TMS_Tyre] "
                sSQL &= " SET "
                sSQL &= " [TyreNumber] = " & typConnection.dbcConnector.Str2SQL(.TyreNumber) & ", "
                sSQL &= " [SerialNumber] = " & typConnection.dbcConnector.Str2SQL(.SerialNumber) & ", "
                sSQL &= " [BatchNumber] = " & typConnection.dbcConnector.Str2SQL(.BatchNumber) & ", "
                sSQL &= " [BarCode] = " & typConnection.dbcConnector.Str2SQL(.BarCode) & ", "
                sSQL &= " [TypeID] = " & .TypeID & ", "
                sSQL &= " [CaseExpectedRetreads] = " & .CaseExpectedRetreads & ", "
                sSQL &= " [CaseActualRetreads] = " & .CaseActualRetreads & ", "
                sSQL &= " [CaseProposedKms] = " & .CaseProposedKms & ", "
                sSQL &= " [CaseAccumulatedKms] = " & .CaseAccumulatedKms & ", "
                sSQL &= " [RetreadProposedKms] = " & .RetreadProposedKms & ", "
                sSQL &= " [RetreadActualKms] = " & .RetreadActualKms & ", "
                sSQL &= " [CurrentTreadDepth] = " & .CurrentTreadDepth & ", "
                sSQL &= " [PurchaseCost] = " & .PurchaseCost & ", "
                sSQL &= " [TotalCost] = " & .TotalCost & ", "
                sSQL &= " [PurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.PurchaseDate) & ", "
                sSQL &= " [CurrentFleetID] = " & .CurrentFleetID & ", "
                sSQL &= " [CurrentLocationID] = " & .CurrentLocationID & ", "
                sSQL &= " [CurrentPosition] = " & .CurrentPosition & ", "
                sSQL &= " [LastInspectionDate] = " & typConnection.dbcConnector.Date2SQL(.LastInspectionDate) & ", "
                sSQL &= " [InspectionFreqDays] = " & .InspectionFreqDays & ", "
                sSQL &= " [RetireDate] = " & typConnection.dbcConnector.Date2SQL(.RetireDate) & ", "
                sSQL &= " [RetireReasonID] = " & .RetireReasonID & ", "
                sSQL &= " [MiscNotesID] = " & .MiscNotesID & ", "
                sSQL &= " [Branded] = " & .Branded & ", "
                sSQL &= " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                sSQL &= " [PreviousFleetID] = " & .PreviousFleetID & ", "
                ' This is the last SET item and has no trailing comma before WHERE, so any column
                ' added after it must move the comma.
                sSQL &= " [PreviousPosition] = " & .PreviousPosition & " "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the UPDATE used when a tyre moves. Position, fleet, location, tread depth, movement
    ''' and inspection date are always overwritten. When bIsTyreOff is True, the object's
    ''' CaseAccumulatedKms and RetreadActualKms are treated as amounts to add, not as new totals.
    ''' </summary>
    Public Shared Function GetSQL_UpdateMovementFields(ByVal typTyre As cls_TMS_Tyre, ByVal bIsTyreOff As Boolean, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTyre
                sSQL = " UPDATE [TMS_Tyre] "
                sSQL &= " SET "
                If bIsTyreOff Then
                    ' For example, a stored CaseAccumulatedKms of 40000 and an object value of
                    ' 1500 give 41500. For this to be correct, the caller must put only the
                    ' distance just travelled in these fields.
                    sSQL &= " [CaseAccumulatedKms] = [CaseAccumulatedKms] + " & .CaseAccumulatedKms & ", "
                    sSQL &= " [RetreadActualKms] = [RetreadActualKms] + " & .RetreadActualKms & ", "
                End If
                sSQL &= " [CurrentMovement] = " & .CurrentMovement & ", "
                sSQL &= " [CurrentTreadDepth] = " & .CurrentTreadDepth & ", "
                sSQL &= " [CurrentFleetID] = " & .CurrentFleetID & ", "
                sSQL &= " [CurrentLocationID] = " & .CurrentLocationID & ", "
                sSQL &= " [CurrentPosition] = " & .CurrentPosition & ", "
                sSQL &= " [LastInspectionDate] = " & typConnection.dbcConnector.Date2SQL(.LastInspectionDate) & ", "
                sSQL &= " [PreviousFleetID] = " & .PreviousFleetID & ", "
                sSQL &= " [PreviousPosition] = " & .PreviousPosition & " "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the statement that records a retread. It adds one to CaseActualRetreads, resets
    ''' RetreadActualKms to 0, and takes RetreadProposedKms from the tyre type's ProposedRetreadKMs.
    ''' </summary>
    Public Shared Function GetSQL_Retread_Apply(ByVal lTyreID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE TMS_Tyre "
            sSQL &= " SET CaseActualRetreads = CaseActualRetreads + 1 "
            sSQL &= " " & vbTab & ", RetreadActualKms = 0 "
            sSQL &= " " & vbTab & ", RetreadProposedKms = TMS_TyreType.ProposedRetreadKMs "
            sSQL &= " FROM TMS_Tyre "
            ' Because this is a LEFT JOIN, a tyre whose TypeID matches no type row still updates,
            ' but RetreadProposedKms becomes NULL.
            sSQL &= " LEFT JOIN TMS_TyreType ON TMS_TyreType.ID = TMS_Tyre.TypeID "
            sSQL &= " WHERE TMS_Tyre.ID = " & lTyreID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Undoes a retread. It subtracts one from CaseActualRetreads, adds iRetreadKms back onto
    ''' RetreadActualKms, and chooses the proposed distance from the tyre type.
    ''' </summary>
    Public Shared Function GetSQL_Retread_Reverse(ByVal lTyreID As Long, ByVal iRetreadKms As Integer, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE TMS_Tyre "
            sSQL &= " SET CaseActualRetreads = CaseActualRetreads - 1 "
            sSQL &= "   , RetreadActualKms = RetreadActualKms + " & iRetreadKms
            sSQL &= "   , RetreadProposedKms = "
            ' In the SET list, SQL Server evaluates CaseActualRetreads with its value before the
            ' update. So a tyre at 1 retread, returning to 0, gets the type's ProposedNewKMs, and
            ' a tyre at 3 going to 2 gets ProposedRetreadKMs.
            sSQL &= vbTab & "    CASE WHEN CaseActualRetreads = 1 THEN "
            sSQL &= "           TMS_TyreType.ProposedNewKMs "
            sSQL &= vbTab & vbTab & "ELSE "
            sSQL &= "           TMS_TyreType.ProposedRetreadKMs"
            sSQL &= "       END "
            sSQL &= " FROM TMS_Tyre "
            sSQL &= " LEFT JOIN TMS_TyreType ON TMS_TyreType.ID = TMS_Tyre.TypeID "
            sSQL &= " WHERE TMS_Tyre.ID = " & lTyreID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns two statements in one batch, and the order matters. The first writes the new actual
    ''' and indicated odometer readings onto every uncompleted movement (Completed = 0) for the
    ''' fleet. The second then recalculates CurrentMovement for the tyres on those movements, using
    ''' the readings just written.
    ''' </summary>
    Public Shared Function GetSQL_Update_Odometer(ByVal typOdometerReading As cls_TMS_OdometerReading, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typOdometerReading
                sSQL &= " UPDATE TMS_TyreMovement "
                sSQL &= "   SET "
                sSQL &= "     ActualOdomLast = " & typOdometerReading.ActualOdomKms
                sSQL &= "   , IndicatedOdomLast = " & typOdometerReading.IndicatedOdomKms
                sSQL &= " WHERE FleetID = " & .FleetID
                sSQL &= " AND   Completed = " & 0

                sSQL &= " UPDATE TMS_Tyre "
                ' CurrentMovement is the distance since the movement started. For example,
                ' ActualOdomStart 120000 and a new ActualOdomLast of 123500 give 3500.
                sSQL &= "   SET CurrentMovement = ActualOdomLast - ActualOdomStart "
                sSQL &= " FROM TMS_Tyre "
                sSQL &= " LEFT JOIN TMS_TyreMovement ON TMS_TyreMovement.TyreID = TMS_Tyre.ID "
                sSQL &= " WHERE FleetID = " & .FleetID
                sSQL &= " AND   Completed = " & 0
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

#End Region

#Region " SELECT SQL for TMS_Tyre "

    ''' <summary>
    ''' Builds the SELECT of every TMS_Tyre column and appends sCondition exactly as given. The
    ''' caller must therefore include the WHERE keyword and leading space, and an empty condition
    ''' selects all rows.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Tyre(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [TyreNumber] "
            sSQL &= ", [SerialNumber] "
            sSQL &= ", [BatchNumber] "
            sSQL &= ", [BarCode] "
            sSQL &= ", [TypeID] "
            sSQL &= ", [CaseExpectedRetreads] "
            sSQL &= ", [CaseActualRetreads] "
            sSQL &= ", [CaseProposedKms] "
            sSQL &= ", [CaseAccumulatedKms] "
            sSQL &= ", [RetreadProposedKms] "
            sSQL &= ", [RetreadActualKms] "
            sSQL &= ", [CurrentTreadDepth] "
            sSQL &= ", [PurchaseCost] "
            sSQL &= ", [TotalCost] "
            sSQL &= ", [PurchaseDate] "
            sSQL &= ", [CurrentFleetID] "
            sSQL &= ", [CurrentLocationID] "
            sSQL &= ", [CurrentPosition] "
            sSQL &= ", [LastInspectionDate] "
            sSQL &= ", [InspectionFreqDays] "
            sSQL &= ", [RetireDate] "
            sSQL &= ", [RetireReasonID] "
            sSQL &= ", [MiscNotesID] "
            sSQL &= ", [Branded] "
            sSQL &= ", [Notes] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [CurrentMovement] "
            sSQL &= ", [PreviousFleetID] "
            sSQL &= ", [PreviousPosition] "
            sSQL &= " FROM [TMS_Tyre] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Convenience overload that turns an ID into a WHERE clause and passes it to the string
    ''' overload below, so it returns the same fully populated object.
    ''' </summary>
    Public Shared Function GetTMS_Tyre(ByVal lTMS_TyreID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_Tyre

        Dim typTMS_Tyre As New cls_TMS_Tyre

        Try
            typTMS_Tyre = GetTMS_Tyre(" WHERE [ID] = " & lTMS_TyreID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typTMS_Tyre

    End Function

    ''' <summary>
    ''' Loads the first row matching the search clause and then fills its display fields through the
    ''' five Populate helpers. Each helper catches its own errors, so a failed lookup leaves only
    ''' its own fields empty. When no row matches, the helpers still run, using the default IDs of
    ''' the blank object.
    ''' </summary>
    Public Shared Function GetTMS_Tyre(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_Tyre

        Dim typTMS_Tyre As New cls_TMS_Tyre

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_Tyre(sSearchClause, typConnection)
            typTMS_Tyre = Populate_TMS_Tyre(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            Call PopulateType(typTMS_Tyre, typConnection)
            Call PopulateCurrentLocation(typTMS_Tyre, typConnection)
            Call PopulateRetireReason(typTMS_Tyre, typConnection)
            Call PopulateMiscNotes(typTMS_Tyre, typConnection)
            Call PopulateCurrentFleet(typTMS_Tyre, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typTMS_Tyre

    End Function
#End Region

    ''' <summary>
    ''' Returns True when a tyre other than lExceptID already has the tyre number sTyreNo. Excluding
    ''' lExceptID means a record being re-saved with its own number is not counted as a duplicate.
    ''' Errors from the connector or an exception also return True, so a failed check counts as a
    ''' duplicate rather than as unique.
    ''' </summary>
    Public Shared Function IsExistTMS_Tyre(ByVal sTyreNo As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = "WHERE TyreNumber = " & typConnection.dbcConnector.Str2SQL(sTyreNo)
            sCondition &= " AND ID <> " & lExceptID
            sSQL = GetSQL_TMS_Tyre(sCondition, typConnection)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return True
                ' DatasetIsEmpty returns False when rows were found, which here means the number
                ' is already in use.
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' iGetDetails lookup for tyres that works in both directions: from an ID to its number, or
    ''' from a number to its ID. Code and description both map to TyreNumber. On success, the ByRef
    ''' lID, sCode and sDescription are all overwritten from the row found and True is returned; no
    ''' match, an error, or an ambiguous match returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            If eSearch <> eSearchField.ID Then
                ' For searches other than by ID, the query is wrapped in a derived table limited
                ' to TOP 2, so that more than one match can be detected without reading every
                ' duplicate.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [TMS_Tyre].[ID] "
            sSQL &= ", [TMS_Tyre].[TyreNumber] "
            sSQL &= " FROM [TMS_Tyre] "

            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [TMS_Tyre].[ID] = " & lID
            Else
                sSQL &= " ) As [TMS_Tyre] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' Code and description searches both compare against TyreNumber; they
                        ' differ only in which ByRef argument supplies the value.
                        sSQL &= " TyreNumber = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " TyreNumber = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            Dim dtsList As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsList)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Two returned rows mean the tyre number is not unique. For example, two tyres
                    ' numbered the same give two rows here, and the lookup fails rather than
                    ' picking one.
                    If dtsList.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = dtsList.Tables(0).Rows(0)("TyreNumber")
                    sDescription = dtsList.Tables(0).Rows(0)("TyreNumber")
                    lID = dtsList.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            ' Exceptions are reported through the handler passed in, not through a connection
            ' object, with an exclamation message style; the method then falls through and returns
            ' False.
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return False
    End Function

End Class
