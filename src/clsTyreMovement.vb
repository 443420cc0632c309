' Reads, inserts and updates rows of TMS_TyreMovement by building SQL text and running it through
' the connection's dbcConnector, and keeps the matching tyre row and an odometer reading in step
' with each write. Reads go from a GetTMS_TyreMovement overload to GetSQL_TMS_TyreMovement for the
' SELECT and then to Populate_TMS_TyreMovement, which maps one row. Writes build the movement SQL,
' add the tyre SQL from GetSQL_UpdateTyre, execute it in a transaction and then insert a reading
' built by PopulateReading. With bDoNotCommit set, the write methods join a transaction the caller
' has already begun, and the caller must commit or roll back. Caught exceptions are reported to
' chlHandler.Err_Handler and not rethrown.
Imports DBConnector

Public Class clsTyreMovement

#Region "Select Functions"

    ''' <summary>
    ''' Maps row lRow (the first row by default) of the dataset's first table onto a new movement
    ''' object. If the dataset is empty, the object comes back with default values and no error is
    ''' reported. If a required column holds DBNull, or lRow is past the last row, the exception is
    ''' reported and the object is returned only partly filled.
    ''' </summary>
    Public Shared Function Populate_TMS_TyreMovement(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_TyreMovement

        Dim typTMS_TyreMovement As New cls_TMS_TyreMovement
        Try
            ' DatasetIsEmpty has three outcomes: Error sends the connector's own exception to the
            ' handler, True leaves the object blank, and False maps the row.
            Dim typIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typIsEmpty <> TrueFalseErrorType.Error Then
                If typIsEmpty = TrueFalseErrorType.False Then

                    Dim dtrDataRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    With dtrDataRow

                        typTMS_TyreMovement.ID = .Item("ID")

                        ' A null date is not assigned, so the property keeps the default Date of
                        ' year 1. GetSQL_UpdateTyre tests for that year to tell that a tyre has
                        ' not been taken off yet.
                        If Not IsDBNull(.Item("DateIn")) Then typTMS_TyreMovement.DateIn = CDate(.Item("DateIn"))
                        If Not IsDBNull(.Item("DateOut")) Then typTMS_TyreMovement.DateOut = CDate(.Item("DateOut"))

                        typTMS_TyreMovement.TyreID = .Item("TyreID")
                        typTMS_TyreMovement.FleetID = .Item("FleetID")
                        typTMS_TyreMovement.LocationID = .Item("LocationID")
                        typTMS_TyreMovement.ActualOdomStart = .Item("ActualOdomStart")
                        typTMS_TyreMovement.IndicatedOdomStart = .Item("IndicatedOdomStart")
                        typTMS_TyreMovement.TreadDepthStart = .Item("TreadDepthStart")
                        typTMS_TyreMovement.ActualOdomLast = .Item("ActualOdomLast")
                        typTMS_TyreMovement.IndicatedOdomLast = .Item("IndicatedOdomLast")
                        typTMS_TyreMovement.TreadDepthCurrent = .Item("TreadDepthCurrent")
                        typTMS_TyreMovement.CurrentPosition = .Item("CurrentPosition")
                        typTMS_TyreMovement.Completed = .Item("Completed")
                        typTMS_TyreMovement.ReasonID = .Item("ReasonID")
                        ' ToString turns a DBNull comment into an empty string, so Comments is
                        ' never left holding DBNull.
                        typTMS_TyreMovement.Comments = .Item("Comments").ToString

                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TyreMovement

    End Function

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Finds the open movement, one with Completed = 0, for a tyre on a fleet. For tyre 42 on fleet
    ''' 7 the clause is " WHERE FleetID = 7 AND TyreID = 42 AND Completed = 0". The query has no
    ''' ORDER BY, so if several rows match, whichever comes first is mapped.
    ''' </summary>
    Public Shared Function GetTMS_TyreMovement(ByVal lTyreID As Long, ByVal lFleetID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_TyreMovement

        Dim typTMS_TyreMovement As New cls_TMS_TyreMovement

        Try
            typTMS_TyreMovement = GetTMS_TyreMovement(" WHERE FleetID = " & lFleetID & " AND TyreID = " & lTyreID & " AND Completed = " & 0, typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TyreMovement

    End Function

    ''' <summary>
    ''' Loads a single movement by its primary key.
    ''' </summary>
    Public Shared Function GetTMS_TyreMovement(ByVal lTMS_TyreMovementID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_TyreMovement

        Dim typTMS_TyreMovement As New cls_TMS_TyreMovement

        Try
            typTMS_TyreMovement = GetTMS_TyreMovement(" WHERE [ID] = " & lTMS_TyreMovementID, typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TyreMovement

    End Function

    ''' <summary>
    ''' The search clause is added verbatim after the FROM, so it needs a leading space and its own
    ''' WHERE. An empty clause selects every row, and only the first is mapped.
    ''' </summary>
    Public Shared Function GetTMS_TyreMovement(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_TyreMovement

        Dim typTMS_TyreMovement As New cls_TMS_TyreMovement
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_TyreMovement(sSearchClause, typConnection)
            typTMS_TyreMovement = Populate_TMS_TyreMovement(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TyreMovement

    End Function

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' Saves changes to an existing movement, updates its tyre and records a closing odometer
    ''' reading, all or nothing. With bDoNotCommit set, this function neither begins, commits nor
    ''' rolls back; it only returns False and leaves that to the caller. A positive lFleetID records
    ''' the reading against that fleet instead of the movement's own.
    ''' </summary>
    Public Shared Function UpdateTMS_TyreMovement(ByVal typTMS_TyreMovement As cls_TMS_TyreMovement, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotCommit As Boolean = False, Optional ByVal lFleetID As Long = 0) As Boolean

        UpdateTMS_TyreMovement = False

        Try

            Dim sSQL As String = ""

            Dim typReading As cls_TMS_OdometerReading

            ' The reading takes the Last odometer values and DateOut, which is the tyre-off side,
            ' and references the movement's existing ID.
            typReading = PopulateReading(typTMS_TyreMovement, False, typConnection, lFleetID)

            sSQL = GetSQL_Update_TMS_TyreMovement(typTMS_TyreMovement, typConnection)
            ' The movement update and the tyre update go to the database in a single
            ' ExecTransaction call.
            sSQL &= clsTyreMovement.GetSQL_UpdateTyre(typTMS_TyreMovement, typConnection)

            ' ExecTransaction runs in either case; when bDoNotCommit is set it runs in the
            ' transaction the caller already opened.
            If Not bDoNotCommit Then typConnection.dbcConnector.BeginTransaction()
            UpdateTMS_TyreMovement = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The reading is inserted only after the SQL has succeeded, so a failed update never
            ' leaves an orphan reading.
            If UpdateTMS_TyreMovement Then UpdateTMS_TyreMovement = clsOdometerReading.InsertTMS_OdometerReading(typReading, typConnection, True, True)

            If Not bDoNotCommit Then
                ' A failed commit also falls through to the rollback and the error report below.
                If UpdateTMS_TyreMovement Then UpdateTMS_TyreMovement = typConnection.dbcConnector.CommitTransaction()
                If Not UpdateTMS_TyreMovement Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Saves a batch of movements in one transaction: the first failure stops the loop and the
    ''' whole batch is rolled back. An empty array returns True without opening a transaction, and a
    ''' Nothing array raises an exception that is reported, returning False.
    ''' </summary>
    Public Shared Function UpdateMovements(ByVal typTyreMovement() As cls_TMS_TyreMovement, ByVal bDoReading As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        UpdateMovements = True

        Try

            If typTyreMovement.Length = 0 Then Return True

            UpdateMovements = typConnection.dbcConnector.BeginTransaction()
            If Not UpdateMovements Then Return False

            For i As Integer = 0 To typTyreMovement.Length - 1
                Dim typMovement As cls_TMS_TyreMovement
                typMovement = typTyreMovement(i)
                ' True keeps the inner call from opening or ending its own transaction. No fleet
                ' is passed, so each reading uses its own movement's FleetID.
                UpdateMovements = UpdateTMS_TyreMovement(typTyreMovement(i), typConnection, True)
                If Not UpdateMovements Then Exit For
            Next

            If UpdateMovements Then
                UpdateMovements = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This covers both a failed movement and a failed commit, so a partly saved batch is
            ' always rolled back.
            If Not UpdateMovements Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            ' Once an exception is caught, the result is forced to False whatever earlier steps
            ' returned.
            Return False
        End Try

    End Function

#End Region

#Region "Insert Functions"

    ''' <summary>
    ''' Creates a movement, points its tyre at it and records the opening odometer reading. The new
    ''' database ID is written back into the object passed in, so the caller can see it after the
    ''' call. The flag for sharing a transaction works the same way as in UpdateTMS_TyreMovement.
    ''' </summary>
    Public Shared Function InsertTMS_TyreMovement(ByVal typTMS_TyreMovement As cls_TMS_TyreMovement, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotCommit As Boolean = False) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim typReading As New cls_TMS_OdometerReading

            ' ID is not in the insert, so the database assigns it and Identity reads it back
            ' below.
            sSQL = GetSQL_Insert_TMS_TyreMovement(typTMS_TyreMovement, typConnection) & vbCrLf

            If Not bDoNotCommit Then
                bResult = typConnection.dbcConnector.BeginTransaction()
                ' If the transaction cannot be started, the function returns at once without
                ' reporting anything.
                If Not bResult Then Return False
            End If

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult Then

                ' The ID is read before PopulateReading runs, because the reading's ReferenceID is
                ' copied from it and would otherwise keep the object's old value.
                typTMS_TyreMovement.ID = typConnection.dbcConnector.Identity()

                ' True picks the tyre-on values: the Start odometers and DateIn.
                typReading = PopulateReading(typTMS_TyreMovement, True, typConnection)

                sSQL = clsTyreMovement.GetSQL_UpdateTyre(typTMS_TyreMovement, typConnection) & vbCrLf

                ' The tyre update runs as a second statement in the same open transaction.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            '  Insert the First reading 
            If bResult Then
                bResult = clsOdometerReading.InsertTMS_OdometerReading(typReading, typConnection, True, True)
            End If
            If Not bDoNotCommit Then
                ' A commit is attempted only if every step succeeded; otherwise the code goes
                ' straight to the rollback.
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Moves a tyre by closing one movement and opening another in a single transaction. Element 0
    ''' is the existing movement to close and element 1 is the new one, so the array needs at least
    ''' two entries. The closing reading is recorded against element 1's fleet, which is passed as
    ''' lFleetID.
    ''' </summary>
    Public Shared Function RotateTyre(ByVal typTyreMovement() As cls_TMS_TyreMovement, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean
        Try

            bResult = typConnection.dbcConnector.BeginTransaction
            If Not bResult Then Return False
            bResult = UpdateTMS_TyreMovement(typTyreMovement(0), typConnection, True, typTyreMovement(1).FleetID)

            ' The insert runs only if the close succeeded. Either failure rolls back both, so a
            ' tyre is never left closed without a new movement.
            If bResult Then bResult = InsertTMS_TyreMovement(typTyreMovement(1), typConnection, True)
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function


#End Region

#Region "Populate Functions"

    ''' <summary>
    ''' Builds an odometer reading from a movement without saving it. When bIsTyreOn is True it
    ''' takes IndicatedOdomStart, ActualOdomStart and DateIn; when False it takes the Last odometers
    ''' and DateOut. ReferenceID is copied from the movement's ID, so that ID must already be set.
    ''' </summary>
    Public Shared Function PopulateReading(ByVal typTyreMovement As cls_TMS_TyreMovement, ByVal bIsTyreOn As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal lFleetID As Long = 0) As cls_TMS_OdometerReading
        Dim typReading As New cls_TMS_OdometerReading
        Try
            If bIsTyreOn Then
                typReading.IndicatedOdomKms = typTyreMovement.IndicatedOdomStart
                typReading.ActualOdomKms = typTyreMovement.ActualOdomStart
            Else
                typReading.IndicatedOdomKms = typTyreMovement.IndicatedOdomLast
                typReading.ActualOdomKms = typTyreMovement.ActualOdomLast
            End If
            ' A positive lFleetID overrides the movement's fleet; zero or a negative value keeps
            ' it. For example, a movement on fleet 7 with lFleetID 12 gives a reading on fleet 12.
            If lFleetID > 0 Then
                typReading.FleetID = lFleetID
            Else
                typReading.FleetID = typTyreMovement.FleetID
            End If

            If bIsTyreOn Then
                typReading.ReadDate = typTyreMovement.DateIn
            Else
                typReading.ReadDate = typTyreMovement.DateOut
            End If
            ' DateEntered is the time the reading is built, while ReadDate is the movement's own
            ' date.
            typReading.DateEntered = Now()
            typReading.TypeID = typTyreMovement._ReadingTypeID
            typReading.ReferenceID = typTyreMovement.ID

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typReading
    End Function


    ''' <summary>
    ''' Copies a movement's position, tread depth and previous placement onto a new tyre object, and
    ''' gets the tyre UPDATE from clsTyre.GetSQL_UpdateMovementFields. With bDoNotUpdateOdo set,
    ''' every odometer field is skipped and retread kilometres stay unflagged; the callers in this
    ''' class leave it False.
    ''' </summary>
    Public Shared Function GetSQL_UpdateTyre(ByVal typTyreMovement As cls_TMS_TyreMovement, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotUpdateOdo As Boolean = False) As String

        GetSQL_UpdateTyre = ""

        Dim typTyre As cls_TMS_Tyre
        Dim bUpdateRetreadKms As Boolean

        Try

            typTyre = New cls_TMS_Tyre

            With typTyreMovement
                typTyre.ID = .TyreID
                typTyre.CurrentFleetID = .FleetID
                typTyre.CurrentLocationID = .LocationID
                typTyre.CurrentPosition = .CurrentPosition
                typTyre.CurrentTreadDepth = .TreadDepthCurrent
                typTyre.PreviousFleetID = .PreviousFleetID
                typTyre.PreviousPosition = .PreviousPosition
                ' Year 1 is the default Date left when DateOut was never set or read as null, so
                ' an open movement uses DateIn as its last inspection date.
                If .DateOut.Year = 1 Then
                    typTyre.LastInspectionDate = .DateIn
                Else
                    typTyre.LastInspectionDate = .DateOut
                End If
                If Not bDoNotUpdateOdo Then
                    ' Check specifically if this movement is completed (i.e an Inspection or a removal) 
                    If .Completed = YesNoType.Yes Then
                        typTyre.CurrentMovement = 0
                        ' A completed movement resets CurrentMovement to 0 and carries only this
                        ' movement's distance. For example, a Start of 10000 and a Last of 25000
                        ' give 15000 for both fields.
                        typTyre.CaseAccumulatedKms = .ActualOdomLast - .ActualOdomStart
                        typTyre.RetreadActualKms = .ActualOdomLast - .ActualOdomStart
                        ' This flag tells GetSQL_UpdateMovementFields to include the retread
                        ' kilometres, which happens only for completed movements.
                        bUpdateRetreadKms = True
                    Else
                        ' If not completed update current movement only if an odometer has been supplied 
                        If .ActualOdomLast > 0 Then
                            typTyre.CurrentMovement = .ActualOdomLast - .ActualOdomStart
                        End If
                    End If
                End If
            End With

            GetSQL_UpdateTyre = clsTyre.GetSQL_UpdateMovementFields(typTyre, bUpdateRetreadKms, typConnection)

        Catch Ex As Exception
            ' On failure this returns a statement that executes LogCriticalError with the method
            ' name, so the batch it is added to runs that call instead of an empty string.
            GetSQL_UpdateTyre = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' Builds the INSERT for one movement. The column list and the value list must stay in the same
    ''' order. Dates go through Date2SQL and comments through Str2SQL, while the numeric fields are
    ''' concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TyreMovement(ByVal typTMS_TyreMovement As cls_TMS_TyreMovement, ByVal typConnection As clsConnectionVars, Optional ByVal sTyreID As String = "") As String

        GetSQL_Insert_TMS_TyreMovement = ""

        Try

            With typTMS_TyreMovement

                GetSQL_Insert_TMS_TyreMovement = " INSERT INTO [TMS_TyreMovement] "
                GetSQL_Insert_TMS_TyreMovement &= " ( "
                GetSQL_Insert_TMS_TyreMovement &= "  [DateIn] "
                GetSQL_Insert_TMS_TyreMovement &= ", [DateOut] "
                GetSQL_Insert_TMS_TyreMovement &= ", [TyreID] "
                GetSQL_Insert_TMS_TyreMovement &= ", [FleetID] "
                GetSQL_Insert_TMS_TyreMovement &= ", [LocationID] "
                GetSQL_Insert_TMS_TyreMovement &= ", [ActualOdomStart] "
                GetSQL_Insert_TMS_TyreMovement &= ", [IndicatedOdomStart] "
                GetSQL_Insert_TMS_TyreMovement &= ", [TreadDepthStart] "
                GetSQL_Insert_TMS_TyreMovement &= ", [ActualOdomLast] "
                GetSQL_Insert_TMS_TyreMovement &= ", [IndicatedOdomLast] "
                GetSQL_Insert_TMS_TyreMovement &= ", [TreadDepthCurrent] "
                GetSQL_Insert_TMS_TyreMovement &= ", [CurrentPosition] "
                GetSQL_Insert_TMS_TyreMovement &= ", [Completed] "
                GetSQL_Insert_TMS_TyreMovement &= ", [ReasonID] "
                GetSQL_Insert_TMS_TyreMovement &= ", [Comments] "
                GetSQL_Insert_TMS_TyreMovement &= " ) "
                GetSQL_Insert_TMS_TyreMovement &= " VALUES "
                GetSQL_Insert_TMS_TyreMovement &= " ( "
                GetSQL_Insert_TMS_TyreMovement &= "  " & typConnection.dbcConnector.Date2SQL(.DateIn)
                GetSQL_Insert_TMS_TyreMovement &= ", " & typConnection.dbcConnector.Date2SQL(.DateOut)
                ' A non-empty sTyreID is inserted verbatim in place of the numeric TyreID; the
                ' default empty string keeps the object's value.
                If sTyreID = "" Then
                    GetSQL_Insert_TMS_TyreMovement &= ", " & .TyreID
                Else
                    GetSQL_Insert_TMS_TyreMovement &= ", " & sTyreID
                End If
                GetSQL_Insert_TMS_TyreMovement &= ", " & .FleetID
                GetSQL_Insert_TMS_TyreMovement &= ", " & .LocationID
                GetSQL_Insert_TMS_TyreMovement &= ", " & .ActualOdomStart
                GetSQL_Insert_TMS_TyreMovement &= ", " & .IndicatedOdomStart
                GetSQL_Insert_TMS_TyreMovement &= ", " & .TreadDepthStart
                GetSQL_Insert_TMS_TyreMovement &= ", " & .ActualOdomLast
                GetSQL_Insert_TMS_TyreMovement &= ", " & .IndicatedOdomLast
                GetSQL_Insert_TMS_TyreMovement &= ", " & .TreadDepthCurrent
                GetSQL_Insert_TMS_TyreMovement &= ", " & .CurrentPosition
                GetSQL_Insert_TMS_TyreMovement &= ", " & .Completed
                GetSQL_Insert_TMS_TyreMovement &= ", " & .ReasonID
                GetSQL_Insert_TMS_TyreMovement &= ", " & typConnection.dbcConnector.Str2SQL(.Comments)
                GetSQL_Insert_TMS_TyreMovement &= " ) "

            End With

        Catch Ex As Exception
            GetSQL_Insert_TMS_TyreMovement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the UPDATE for one movement, matched on ID. DateIn, TyreID and the Start odometer and
    ''' tread values are not in the SET list, so they keep the values written when the row was
    ''' inserted.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TyreMovement(ByVal typTMS_TyreMovement As cls_TMS_TyreMovement, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_TMS_TyreMovement = ""

        Try

            With typTMS_TyreMovement

                GetSQL_Update_TMS_TyreMovement = " UPDATE [TMS_TyreMovement] "
                GetSQL_Update_TMS_TyreMovement &= " SET "
                GetSQL_Update_TMS_TyreMovement &= "   [DateOut] = " & typConnection.dbcConnector.Date2SQL(.DateOut)
                GetSQL_Update_TMS_TyreMovement &= " , [FleetID] = " & .FleetID
                GetSQL_Update_TMS_TyreMovement &= " , [LocationID] = " & .LocationID
                GetSQL_Update_TMS_TyreMovement &= " , [ActualOdomLast] = " & .ActualOdomLast
                GetSQL_Update_TMS_TyreMovement &= " , [IndicatedOdomLast] = " & .IndicatedOdomLast
                GetSQL_Update_TMS_TyreMovement &= " , [TreadDepthCurrent] = " & .TreadDepthCurrent
                GetSQL_Update_TMS_TyreMovement &= " , [CurrentPosition] = " & .CurrentPosition
                GetSQL_Update_TMS_TyreMovement &= " , [Completed] = " & .Completed
                GetSQL_Update_TMS_TyreMovement &= " , [ReasonID] = " & .ReasonID
                GetSQL_Update_TMS_TyreMovement &= " , [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments)
                GetSQL_Update_TMS_TyreMovement &= " WHERE [ID] = " & typTMS_TyreMovement.ID

            End With

        Catch Ex As Exception
            GetSQL_Update_TMS_TyreMovement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the SELECT that Populate_TMS_TyreMovement reads. Any column removed here must also be
    ''' removed from that mapping, or every read will raise an exception. sCondition is added
    ''' verbatim after the FROM.
    ''' </summary>
    Public Shared Function GetSQL_TMS_TyreMovement(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_TMS_TyreMovement = ""
        Try
            GetSQL_TMS_TyreMovement = " SELECT "
            GetSQL_TMS_TyreMovement &= "  [ID] "
            GetSQL_TMS_TyreMovement &= ", [DateIn] "
            GetSQL_TMS_TyreMovement &= ", [DateOut] "
            GetSQL_TMS_TyreMovement &= ", [TyreID] "
            GetSQL_TMS_TyreMovement &= ", [FleetID] "
            GetSQL_TMS_TyreMovement &= ", [LocationID] "
            GetSQL_TMS_TyreMovement &= ", [ActualOdomStart] "
            GetSQL_TMS_TyreMovement &= ", [IndicatedOdomStart] "
            GetSQL_TMS_TyreMovement &= ", [TreadDepthStart] "
            GetSQL_TMS_TyreMovement &= ", [ActualOdomLast] "
            GetSQL_TMS_TyreMovement &= ", [IndicatedOdomLast] "
            GetSQL_TMS_TyreMovement &= ", [TreadDepthCurrent] "
            GetSQL_TMS_TyreMovement &= ", [CurrentPosition] "
            GetSQL_TMS_TyreMovement &= ", [Completed] "
            GetSQL_TMS_TyreMovement &= ", [ReasonID] "
            GetSQL_TMS_TyreMovement &= ", [Comments] "
            GetSQL_TMS_TyreMovement &= " FROM [TMS_TyreMovement] "
            GetSQL_TMS_TyreMovement &= sCondition
        Catch Ex As Exception
            GetSQL_TMS_TyreMovement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
