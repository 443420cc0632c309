''' <summary>
''' Builds and runs SQL for the TMS_ManifestLine table, and maps result rows into
''' cls_TMS_ManifestLine objects. Reads pass a clause to GetSQL_TMS_ManifestLine, run it through the
''' connector, and hand the dataset to Populate_TMS_ManifestLine. Writes take SQL from the GetSQL
''' builders and run it with ExecSQL, ExecTransaction or clsCommonFunctions.CompleteTransaction.
''' Every method takes a clsConnectionVars, which supplies both the database connector and the error
''' handler. Failures go to that handler instead of being thrown, and the caller gets a fallback
''' value: False, an empty array, a blank object or a LogCriticalError statement. Several routines
''' keep OrderPosition consistent within a manifest by swapping neighbours, reading the maximum and
''' renumbering lines to 1..n.
''' </summary>
Public Class clsManifestLine

#Region "Populate"

    ''' <summary>
    ''' Maps one row of the dataset's first table onto a new cls_TMS_ManifestLine; lRow picks the
    ''' row and defaults to the first. If the dataset is empty, reports an error or a column read
    ''' throws, the caller gets the object as far as it was filled, which is a fresh default object
    ''' if nothing was read.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ManifestLine
        Dim typReturn As New cls_TMS_ManifestLine
        ' Check for Errors
        Try
            ' DatasetIsEmpty gives a three-way answer. Error reports the connector's stored
            ' exception, and False means rows exist and are mapped. True, meaning empty, has no
            ' branch, so the blank object is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' CInt narrows the Long row index. An index past the last row throws before
                    ' any field is set, so the Catch reports it and the object stays blank.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' The columns read here must match those selected by
                        ' GetSQL_TMS_ManifestLine, and a missing column throws at that field.
                        ' These fields are read without a DBNull test, unlike the two date columns
                        ' below.
                        typReturn.ID = .Item("ID")
                        typReturn.ManifestID = .Item("ManifestID")
                        typReturn.ConsignmentID = .Item("ConsignmentID")
                        typReturn.CNItemLineID = .Item("CNItemLineID")
                        typReturn.LineStatusID = .Item("LineStatusID")
                        typReturn.OrderPosition = .Item("OrderPosition")
                        typReturn.ManifestActivityID = .Item("ManifestActivityID")
                        typReturn.LocalManifestCalculationMethodID = .Item("LocalManifestCalculationMethodID")
                        typReturn.GPSStatusID = .Item("GPSStatusID")
                        typReturn.ManifestType = .Item("ManifestType")
                        typReturn.ManifestFleetID = .Item("ManifestFleetID")
                        ' Only ActualArrivalTime and LastMovementDate are tested for NULL; when
                        ' NULL they keep whatever value a new cls_TMS_ManifestLine starts with.
                        If Not IsDBNull(.Item("ActualArrivalTime")) Then
                            typReturn.ActualArrivalTime = .Item("ActualArrivalTime")
                        End If
                        typReturn.PrevPlanningID = .Item("PrevPlanningID")
                        typReturn.NextPlanningID = .Item("NextPlanningID")
                        If Not IsDBNull(.Item("LastMovementDate")) Then
                            typReturn.LastMovementDate = .Item("LastMovementDate")
                        End If
                    End With
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        ' Assigning to the function name is VB's older return form; the object is returned on
        ' every path, including after errors.
        Populate_TMS_ManifestLine = typReturn

    End Function

    ''' <summary>
    ''' Gets the full-row UPDATE from GetSQL_Update_TMS_ManifestLine and runs it with ExecSQL. A
    ''' False from ExecSQL is reported with the connector's last exception, and an exception while
    ''' building or running also returns False.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, _
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If the builder failed, sSQL holds the LogCriticalError call, so this execution runs
            ' that procedure and the result reflects it rather than an update.
            sSQL = GetSQL_Update_TMS_ManifestLine(typTMS_ManifestLine, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        UpdateTMS_ManifestLine = bReturn
    End Function

    ''' <summary>
    ''' Same flow as UpdateTMS_ManifestLine but with the INSERT builder; the new row's ID is neither
    ''' returned nor written back onto the object.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, _
                          ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ManifestLine(typTMS_ManifestLine, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        InsertTMS_ManifestLine = bReturn
    End Function

    ''' <summary>
    ''' Produces a single-row INSERT from the object's fields. ID is not in the column list, so the
    ''' ID the object holds plays no part.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, _
                                                          ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_ManifestLine
                sSQL = " INSERT INTO [TMS_ManifestLine] "
                sSQL += " ( "
                sSQL += "  [ManifestID] "
                sSQL += ", [ConsignmentID] "
                sSQL += ", [CNItemLineID] "
                sSQL += ", [LineStatusID] "
                sSQL += ", [OrderPosition] "
                sSQL += ", [ManifestActivityID] "
                sSQL += ", [LocalManifestCalculationMethodID] "
                sSQL += ", [GPSStatusID] "
                sSQL += ", [ManifestType] "
                sSQL += ", [ManifestFleetID] "
                sSQL += ", [ActualArrivalTime] "
                sSQL += ", [PrevPlanningID] "
                sSQL += ", [NextPlanningID] "
                sSQL += ", [LastMovementDate] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Numeric fields are concatenated without quoting, so their string form goes
                ' straight into the VALUES list; for example, ManifestID 42 and ConsignmentID 7
                ' give "  42, 7". The values must follow the column list above one for one.
                sSQL += "  " & .ManifestID
                sSQL += ", " & .ConsignmentID
                sSQL += ", " & .CNItemLineID
                sSQL += ", " & .LineStatusID
                sSQL += ", " & .OrderPosition
                sSQL += ", " & .ManifestActivityID
                sSQL += ", " & .LocalManifestCalculationMethodID
                sSQL += ", " & .GPSStatusID
                sSQL += ", " & .ManifestType
                sSQL += ", " & .ManifestFleetID
                ' Only ActualArrivalTime goes through Date2SQL for database formatting; the other
                ' fields are written as plain numbers.
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime)
                sSQL += ", " & .PrevPlanningID
                sSQL += ", " & .NextPlanningID
                ' LastMovementDate is stamped with the server's current time rather than taken
                ' from the object, so a new line starts with its insert time.
                sSQL += ", GetDate() "
                sSQL += " ) "
            End With
        Catch excError As Exception
            ' On failure the builder returns a call to the LogCriticalError procedure with this
            ' method's name. A caller that executes whatever comes back then logs the failure
            ' instead of running a partial statement. Every GetSQL builder in this class uses the
            ' same fallback.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_TMS_ManifestLine = sSQL
    End Function

    ''' <summary>
    ''' Builds an INSERT ... SELECT that copies each existing manifest line of one consignment once
    ''' per item line of that consignment, setting CNItemLineID to that item line's ID. The source
    ''' lines themselves are not changed by this statement.
    ''' </summary>
    Public Shared Function GetSQL_SplitInsertManifestLine(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL += "INSERT INTO TMS_ManifestLine"
            sSQL += " ("
            sSQL += "  [ManifestID] "
            sSQL += ", [ConsignmentID] "
            sSQL += ", [CNItemLineID] "
            sSQL += ", [LineStatusID] "
            sSQL += ", [OrderPosition] "
            sSQL += ", [ManifestActivityID] "
            sSQL += ", [LocalManifestCalculationMethodID] "
            sSQL += ", [GPSStatusID] "
            sSQL += ", [ManifestType] "
            sSQL += ", [ManifestFleetID] "
            sSQL += ", [ActualArrivalTime] "
            sSQL += ", [PrevPlanningID] "
            sSQL += ", [NextPlanningID] "
            sSQL += ", [LastMovementDate] "
            sSQL += " )  " & vbNewLine
            sSQL += " SELECT "
            sSQL += "  TMS_ManifestLine.[ManifestID] "
            sSQL += ", TMS_ManifestLine.[ConsignmentID] "
            sSQL += ", TMS_CNItemLine.ID AS [CNItemLineID] "
            sSQL += ", TMS_ManifestLine.[LineStatusID] "
            sSQL += ", TMS_ManifestLine.[OrderPosition] "
            sSQL += ", TMS_ManifestLine.[ManifestActivityID] "
            sSQL += ", [LocalManifestCalculationMethodID] "
            sSQL += ", TMS_ManifestLine.[GPSStatusID] "
            sSQL += ", TMS_ManifestLine.[ManifestType] "
            sSQL += ", TMS_ManifestLine.[ManifestFleetID] "
            sSQL += ", TMS_ManifestLine.[ActualArrivalTime] "
            ' When no per-item planning row matches, or the source line had no planning link,
            ' ISNULL writes 0 into the copy's planning ID.
            sSQL += ", ISNULL([PrevPlanning].[ID],0) "
            sSQL += ", ISNULL([NextPlanning].[ID],0) "
            sSQL += ", TMS_ManifestLine.[LastMovementDate] "
            sSQL += " FROM TMS_ManifestLine " & vbNewLine
            ' Joining through TMS_ConsignmentLine to TMS_CNItemLine multiplies rows. With 2
            ' manifest lines and 3 item lines on the consignment, the SELECT yields 6 rows, each
            ' carrying one item line's ID. A consignment with no item lines yields none.
            sSQL += " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = TMS_ManifestLine.ConsignmentID " & vbNewLine
            sSQL += " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID " & vbNewLine

            ' Each planning link is remapped. CurPrevPlanning is the planning row the source line
            ' points at. PrevPlanning is the row for the same consignment, location reference and
            ' reference type that belongs to the new item line.
            sSQL += " LEFT JOIN TMS_ConsignmentPlanning AS CurPrevPlanning ON CurPrevPlanning.ID = TMS_ManifestLine.PrevPlanningID "
            sSQL += " LEFT JOIN TMS_ConsignmentPlanning AS PrevPlanning ON PrevPlanning.ConsignmentID = CurPrevPlanning.ConsignmentID "
            sSQL += " AND PrevPlanning.LocationReferenceID = CurPrevPlanning.LocationReferenceID "
            sSQL += " AND PrevPlanning.LocationReferenceTypeID = CurPrevPlanning.LocationReferenceTypeID "
            sSQL += " AND PrevPlanning.CNItemLineID = TMS_CNItemLine.ID "
            ' The NextPlanningID link is remapped the same way as the previous one above.
            sSQL += " LEFT JOIN TMS_ConsignmentPlanning AS CurNextPlanning ON CurNextPlanning.ID = TMS_ManifestLine.NextPlanningID "
            sSQL += " LEFT JOIN TMS_ConsignmentPlanning AS NextPlanning ON NextPlanning.ConsignmentID = CurNextPlanning.ConsignmentID "
            sSQL += " AND NextPlanning.LocationReferenceID = CurNextPlanning.LocationReferenceID "
            sSQL += " AND NextPlanning.LocationReferenceTypeID = CurNextPlanning.LocationReferenceTypeID "
            sSQL += " AND NextPlanning.CNItemLineID = TMS_CNItemLine.ID "

            sSQL += " WHERE TMS_ManifestLine.ConsignmentID = " & lConsignmentID & vbNewLine
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_SplitInsertManifestLine = sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose ID matches the object's ID, so a zero or unknown ID
    ''' matches no row and nothing changes. LastMovementDate is set to the server time rather than
    ''' to the object's value.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, _
                                                          ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_ManifestLine
                sSQL = " UPDATE [TMS_ManifestLine] "
                sSQL += " SET "
                sSQL += "  [ManifestID] = " & .ManifestID
                sSQL += ", [ConsignmentID] = " & .ConsignmentID
                sSQL += ", [CNItemLineID] = " & .CNItemLineID
                sSQL += ", [LineStatusID] = " & .LineStatusID
                sSQL += ", [OrderPosition] = " & .OrderPosition
                sSQL += ", [ManifestActivityID] = " & .ManifestActivityID
                sSQL += ", [LocalManifestCalculationMethodID] = " & .LocalManifestCalculationMethodID
                sSQL += ", [GPSStatusID] = " & .GPSStatusID
                sSQL += ", [ManifestType] = " & .ManifestType
                sSQL += ", [ManifestFleetID] = " & .ManifestFleetID
                sSQL += ", [ActualArrivalTime] = " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime)
                sSQL += ", [PrevPlanningID] = " & .PrevPlanningID
                sSQL += ", [NextPlanningID] = " & .NextPlanningID
                sSQL += ", [LastMovementDate] = GetDate() "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' Here &= and += both append text. The ID is the only filter; for example, ID 1234
                ' ends the statement with " [ID]  = 1234".
                sSQL &= .ID
            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_TMS_ManifestLine = sSQL
    End Function

    ''' <summary>
    ''' Deletes by ID only; the object's other fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, _
                                                      ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_ManifestLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_ManifestLine.ID
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_TMS_ManifestLine = sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as-is after the table name, so it must carry its own leading space
    ''' and WHERE or ORDER BY keywords, for example " WHERE [ManifestID] = 5". An empty string
    ''' selects every row. The column list is the one Populate_TMS_ManifestLine reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestLine(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ManifestID] "
            sSQL += ", [ConsignmentID] "
            sSQL += ", [CNItemLineID] "
            sSQL += ", [LineStatusID] "
            sSQL += ", [OrderPosition] "
            sSQL += ", [ManifestActivityID] "
            sSQL += ", [LocalManifestCalculationMethodID] "
            sSQL += ", [GPSStatusID] "
            sSQL += ", [ManifestType] "
            sSQL += ", [ManifestFleetID] "
            sSQL += ", [ActualArrivalTime] "
            sSQL += ", [PrevPlanningID] "
            sSQL += ", [NextPlanningID] "
            sSQL += ", [LastMovementDate] "
            sSQL += " FROM [TMS_ManifestLine] "
            sSQL += sCondition
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetSQL_TMS_ManifestLine = sSQL
    End Function

    ''' <summary>
    ''' This overload is chosen when a Long ID is passed; it builds the WHERE clause and defers to
    ''' the String overload below. An ID that matches no row yields a blank object, not Nothing.
    ''' </summary>
    Public Shared Function GetTMS_ManifestLine(ByVal lTMS_ManifestLineID As Long, _
                               ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestLine
        Dim typReturn As New cls_TMS_ManifestLine
        Try
            typReturn = GetTMS_ManifestLine(" WHERE [ID] = " & lTMS_ManifestLineID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetTMS_ManifestLine = typReturn
    End Function

    ''' <summary>
    ''' Runs the query and maps only the first row returned. A clause that matches several lines
    ''' gives back just one, in whatever order the database returns them. The clause is passed
    ''' straight to GetSQL_TMS_ManifestLine, so it must include WHERE.
    ''' </summary>
    Public Shared Function GetTMS_ManifestLine(ByVal sSearchClause As String, _
                               ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestLine
        Dim typReturn As New cls_TMS_ManifestLine
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ManifestLine(sSearchClause, typConnection)
            typReturn = Populate_TMS_ManifestLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        GetTMS_ManifestLine = typReturn
    End Function

    ''' <summary>
    ''' Unlike GetTMS_ManifestLine, this adds the WHERE keyword itself, so sCondition is a bare
    ''' predicate such as "ManifestID = 5". sOrderBy, when given, is a column list such as
    ''' "OrderPosition". The result has zero length when nothing matches or anything fails.
    ''' </summary>
    Public Shared Function GetManifestLinesAsDataRows(ByVal sCondition As String, _
                               ByVal typConnection As clsConnectionVars, Optional ByVal sOrderBy As String = "") As DataRow()
        ' drRows(-1) declares a zero-length array, so callers can loop over or count the result
        ' without a Nothing check.
        Dim drRows(-1) As DataRow
        Dim sSQL As String

        Try
            sSQL = GetSQL_TMS_ManifestLine(" WHERE " & sCondition & If(String.IsNullOrEmpty(sOrderBy), "", " ORDER BY " & sOrderBy), typConnection)
            Dim dtbReturn As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)

            ' A Nothing table, or one with no columns, is treated as a failed query and reported.
            ' A table with columns but no rows is a normal empty result and leaves the array
            ' empty.
            If dtbReturn Is Nothing OrElse dtbReturn.Columns.Count = 0 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtbReturn.Rows.Count > 0 Then
                ReDim drRows(dtbReturn.Rows.Count - 1)
                ' CopyTo fills the resized array with references to the table's rows, so changes
                ' made through the array change dtbReturn's data.
                dtbReturn.Rows.CopyTo(drRows, 0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return drRows

    End Function

    ''' <summary>
    ''' Returns the manifest lines matching sCondition, with the customer order ID and two delivery
    ''' dates attached. sCondition is a bare predicate because WHERE is added here. Both joins are
    ''' LEFT joins, so lines without a consignment or customer order still appear.
    ''' </summary>
    Public Shared Function GetManifestLinesJoinCustOrders(ByVal sCondition As String, _
                               ByVal typConnection As clsConnectionVars) As DataTable
        Dim dtbReturn As DataTable = New DataTable

        Try

            Dim sSQL As String = ""

            sSQL = " SELECT "
            sSQL += "  ML.[ID] "
            sSQL += ", ML.[ManifestID] "
            sSQL += ", ML.[ConsignmentID] "
            sSQL += ", ML.[CNItemLineID] "
            sSQL += ", ML.[LineStatusID] "
            sSQL += ", ML.[OrderPosition] "
            sSQL += ", ML.[ManifestActivityID] "
            sSQL += ", ML.[LocalManifestCalculationMethodID] "
            sSQL += ", ML.[GPSStatusID] "
            sSQL += ", ML.[ManifestType] "
            sSQL += ", ML.[ManifestFleetID] "
            sSQL += ", ML.[ActualArrivalTime] "
            sSQL += ", ML.[PrevPlanningID] "
            sSQL += ", ML.[NextPlanningID] "
            sSQL += ", ML.[LastMovementDate] "
            ' ISNULL fills gaps. No customer order gives CustomerOrderID 0 and the server's
            ' current date as its delivery date, and the same date default applies when the
            ' consignment row is missing. A consignment with two customer orders produces two rows
            ' for each of its manifest lines.
            sSQL += ", ISNULL(CO.ID,0) AS CustomerOrderID "
            sSQL += ", ISNULL(CO.DeliveryDate,GETDATE()) AS CustomerOrderDeliveryDate "
            sSQL += ", ISNULL(C.DeliveryDate,GETDATE()) AS ConsignmentDeliveryDate "

            sSQL += " FROM [TMS_ManifestLine] ML "
            sSQL += " LEFT JOIN [TMS_Consignment] C ON C.ID = ML.ConsignmentID "
            sSQL += " LEFT JOIN [CustomerOrder] CO ON CO.ConsignmentID = ML.ConsignmentID "
            sSQL += " WHERE " & sCondition

            ' The table from GetDataTable replaces the empty one created above, so a Nothing from
            ' the connector is reported and then returned as Nothing.
            dtbReturn = typConnection.dbcConnector.GetDataTable(sSQL)

            If dtbReturn Is Nothing OrElse dtbReturn.Columns.Count = 0 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return dtbReturn
    End Function

    ''' <summary>
    ''' Moves the given lines to a target tracking status in one statement run by
    ''' CompleteTransaction, and stamps LastMovementDate. Only lines whose current status is one of
    ''' two allowed tracking statuses change; lines in any other status are left as they are.
    ''' </summary>
    Public Shared Function SetLineToNotified(ByVal lstManifestLineID As List(Of Long), _
                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRtn As Boolean = False

        Try
            Dim lstAllowedStatuses As New List(Of Long)

            ' The two IDs looked up here form the list of current statuses a line must have to
            ' change. The target status in the SET clause comes from the same lookup with a
            ' different key.
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1, CType(4, ManageParameters.ReturnTypes), False)
            lstAllowedStatuses.Add(lStatusID)

            lStatusID = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 15, CType(4, ManageParameters.ReturnTypes), False)
            lstAllowedStatuses.Add(lStatusID)

            Dim sSQL As String = ""
            sSQL = " UPDATE [TMS_ManifestLine] SET " & vbNewLine
            sSQL += "    [LineStatusID] = " & _
                                  clsParamVar.GetID(typConnection, "TRACKING_STATUS", 4, CType(4, ManageParameters.ReturnTypes), False) & vbNewLine
            sSQL += " ,LastMovementDate = GetDate() " & vbNewLine
            sSQL += " WHERE " & vbNewLine
            ' String.Join renders the lists as comma-separated numbers; for example, IDs 10, 11
            ' and 12 become "IN(10,11,12)".
            sSQL += "   [ID] IN(" & String.Join(",", lstManifestLineID) & ") " & vbNewLine
            sSQL += " AND [LineStatusID] IN(" & String.Join(",", lstAllowedStatuses) & ") " & vbNewLine

            bRtn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bRtn
    End Function

    ''' <summary>
    ''' Changes only ManifestFleetID on one line and leaves LastMovementDate alone. It runs through
    ''' the connector's ExecTransaction, not the CompleteTransaction helper used elsewhere in this
    ''' class.
    ''' </summary>
    Public Shared Function UpdateManifestFleet(ByVal lManifestLineID As Long, _
                                               ByVal lManifestFleetID As Long, _
                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRtn As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL += " UPDATE [TMS_ManifestLine] " & vbNewLine
            sSQL += "   SET [ManifestFleetID] = " & lManifestFleetID & vbNewLine
            sSQL += " WHERE  [ID] = " & lManifestLineID & vbNewLine

            bRtn = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bRtn
    End Function

    ''' <summary>
    ''' Builds one UPDATE per line ID with GetSQLUpdateLocalManifestCalculationMethod, separates
    ''' them with newlines and passes the whole batch once to CompleteTransaction. For example, IDs
    ''' 3 and 8 produce two statements setting the same method ID.
    ''' </summary>
    Public Shared Function UpdateLocalManifestCalculationMethod(ByVal lstManifestLineIDs As List(Of Long), _
                                                      ByVal lLocalManifestCalculationID As Long, _
                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRtn As Boolean = False

        Try
            Dim sSQL As String = ""

            For Each lManifestLineID As Long In lstManifestLineIDs
                ' If building one statement fails, its LogCriticalError call takes its place in
                ' the batch alongside the other statements.
                sSQL += GetSQLUpdateLocalManifestCalculationMethod(lManifestLineID, lLocalManifestCalculationID, typConnection)
                sSQL += vbNewLine
            Next

            bRtn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRtn
    End Function

    ''' <summary>
    ''' Builds an update for a single row that does not change LastMovementDate; it is used as one
    ''' element of the batch above.
    ''' </summary>
    Public Shared Function GetSQLUpdateLocalManifestCalculationMethod(ByVal lManifestLineID As Long, ByVal lLocalManifestCalculationID As Long, _
                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "UPDATE "
            sSQL += " TMS_ManifestLine "
            sSQL += "SET "
            sSQL += " LocalManifestCalculationMethodID = " & lLocalManifestCalculationID
            sSQL += " WHERE "
            sSQL += " ID = " & lManifestLineID
        Catch exError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the IDs of all lines on one manifest, ordered by sOrderByClause, as a DataRow array.
    ''' The array is empty when nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function GetTrackingIDsForManifest(ByVal lManifestID As Long, ByVal sOrderByClause As String, _
                                ByVal typConnection As clsConnectionVars) As DataRow()
        Dim drRows(-1) As DataRow

        Try
            Dim sSQL As String = GetSQLTrackingIDsForManifest(lManifestID, sOrderByClause, typConnection)
            Dim dtbReturn As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)
            ' If the connector returns Nothing, this line throws and lands in the Catch, so the
            ' empty array is returned.
            If dtbReturn.Rows.Count > 0 Then

                ReDim drRows(dtbReturn.Rows.Count - 1)
                dtbReturn.Rows.CopyTo(drRows, 0)

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return drRows
    End Function

    Public Shared Function GetSQLTrackingIDsForManifest(ByVal lManifestID As Long, ByVal sOrderByClause As String, _
                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = "SELECT ID FROM TMS_ManifestLine "
            sSQL += " WHERE ManifestID = " & lManifestID
            ' sOrderByClause follows "Order By" directly, so it must be a non-empty column
            ' expression such as "OrderPosition, ID".
            sSQL += " Order By " & sOrderByClause

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ' Moving the Order Position of a Consignment up or down.
    Public Shared Function MoveConsignmentOrActivityOrder(ByVal lTrackingID As Long, _
                                                   ByVal iUpOrDown As Integer, _
                                                   ByVal iOrderPosition As Long, _
                                                   ByVal lManifestID As Long, _
                            ByVal typConnection As clsConnectionVars) As Boolean
        ' lTrackingID is the manifest line's ID. Both UPDATE statements from the builder are
        ' passed to CompleteTransaction in one call.
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MoveConsignmentOrActivityOrder(lTrackingID, iUpOrDown, iOrderPosition, lManifestID, typConnection)
            bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Public Shared Function GetSQL_MoveConsignmentOrActivityOrder(ByVal lManifestLineID As Long, _
                              ByVal iUpOrDown As Integer, _
                              ByVal iOrderPosition As Long, _
                              ByVal lManifestID As Long, _
                              ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL += "UPDATE "
            sSQL += "   TMS_ManifestLine "
            sSQL += "SET "
            ' iOrderPosition must match the line's stored position, because the second statement
            ' finds the neighbour from it rather than reading the position from the table.
            sSQL += "    OrderPosition = OrderPosition + " & iUpOrDown
            sSQL += " ,  LastMovementDate =  GetDate() "
            sSQL += " WHERE ID = " & lManifestLineID

            sSQL += " UPDATE "
            sSQL += "   TMS_ManifestLine "
            sSQL += "SET "
            sSQL += "   OrderPosition = OrderPosition + " & (iUpOrDown * -1)
            sSQL += " ,  LastMovementDate =  GetDate() "
            sSQL += " WHERE "
            ' After the first statement, the moved line itself sits at iOrderPosition + iUpOrDown,
            ' so without this ID filter it would be shifted straight back.
            sSQL += "   ID <> " & lManifestLineID
            sSQL += "   AND ManifestID = " & lManifestID
            sSQL += "   AND OrderPosition = " & (iOrderPosition + iUpOrDown)

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets the GPS status and arrival time of one line. A date more than nine years before the
    ''' current local time, such as an unset Date, is written as NULL; any later date goes through
    ''' Date2SQL.
    ''' </summary>
    Public Shared Function UpdateGPSStatus(ByVal lManifestLineID As Long, _
                                           ByVal lGPSStatusID As Long, _
                                           ByVal dteActualArrival As Date, _
                           ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRtn As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = " UPDATE [TMS_ManifestLine] "
            sSQL += " SET [GPSStatusID] = " & lGPSStatusID
            If dteActualArrival < System.DateTime.Now.AddYears(-9) Then
                sSQL += ", ActualArrivalTime = NULL "
            Else
                sSQL += ", ActualArrivalTime = " & typConnection.dbcConnector.Date2SQL(dteActualArrival)
            End If

            sSQL += " WHERE  [ID] = " & lManifestLineID

            bRtn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            ' On exception the result is forced to False; otherwise it is whatever ExecSQL
            ' returned.
            bRtn = False
        End Try

        Return bRtn
    End Function

    ''' <summary>
    ''' Reports whether any manifest line exists for the consignment and, through the ByRef
    ''' lManifestID, which manifest the first one found belongs to. lManifestID is reset to 0 first,
    ''' so callers read 0 unless a row is found.
    ''' </summary>
    Public Shared Function IsConsignmentManifested(ByVal lConsignmentID As Long, _
                               ByVal typConnection As clsConnectionVars, _
                               Optional ByRef lManifestID As Long = 0) As Boolean
        Dim sSQL As String = ""
        Dim dstManListID As DataSet
        Dim elsResult As DBConnector.TrueFalseErrorType
        Dim bRtn As Boolean = True

        Try

            lManifestID = 0
            sSQL = "SELECT TOP 1 ID, ManifestID FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID
            dstManListID = typConnection.dbcConnector.GetDataSet(sSQL)
            elsResult = typConnection.dbcConnector.DatasetIsEmpty(dstManListID)
            If elsResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' A failed query is reported and still counts as manifested (True), with
                ' lManifestID left at 0. An exception also leaves the initial True.
                bRtn = True
            ElseIf elsResult = DBConnector.TrueFalseErrorType.False Then
                ' Item(1) is ManifestID, the second column in the SELECT list.
                lManifestID = dstManListID.Tables(0).Rows(0).Item(1)
                bRtn = True
            ElseIf elsResult = DBConnector.TrueFalseErrorType.True Then
                bRtn = False
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        IsConsignmentManifested = bRtn

    End Function

    ''' <summary>
    ''' Checks whether the manifest has any line in the given status whose item barcode has no scan
    ''' logged against that same manifest; True means at least one such line exists.
    ''' </summary>
    Public Shared Function NotDeliveredNotScanned(ByVal lManifestID As Long, ByVal lLineStatusID As Long, _
                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRtn As Boolean = False
        Dim sSQL As String = ""
        Dim dstReturn As DataSet
        Dim elsResult As DBConnector.TrueFalseErrorType

        Try
            sSQL = ""
            sSQL += " SELECT TMS_ManifestLine.ID " & vbNewLine
            sSQL += " FROM TMS_ManifestLine " & vbNewLine
            sSQL += " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            ' The LEFT JOIN plus "BarcodeScanLog.ID IS NULL" keeps only lines with no matching
            ' scan, and a scan of the same barcode under another manifest does not count. Lines
            ' whose CNItemLineID has no item line are dropped by the INNER JOIN and never
            ' reported.
            sSQL += " LEFT JOIN BarcodeScanLog ON BarcodeScanLog.Barcode = TMS_CNItemLine.Barcode " & vbNewLine
            sSQL += "           AND BarcodeScanLog.ManifestID = TMS_ManifestLine.ManifestID " & vbNewLine
            sSQL += " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
            sSQL += " AND   TMS_ManifestLine.LineStatusID = " & lLineStatusID
            sSQL += " AND   BarcodeScanLog.ID IS NULL "

            dstReturn = typConnection.dbcConnector.GetDataSet(sSQL)
            elsResult = typConnection.dbcConnector.DatasetIsEmpty(dstReturn)
            ' A query error is reported and returns True, the same as finding unscanned lines; an
            ' exception keeps the initial False.
            If elsResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                bRtn = True
            ElseIf elsResult = DBConnector.TrueFalseErrorType.False Then
                bRtn = True
            Else
                bRtn = False
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        NotDeliveredNotScanned = bRtn
    End Function

    ' selects the largest order position for a Manifest.
    Public Shared Function GetManifestLargestOrderPosition(ByVal lManifestID As Long, _
                                ByVal typConnection As clsConnectionVars) As Integer
        ' Callers get 999 when the query errors or throws.
        Dim iReturn As Integer = 999
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT MAX(OrderPosition) AS OrderPosition FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
            Dim dstManList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstManList)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' MAX over no rows still returns one row holding NULL, so a manifest with no
                    ' lines gives 0. Otherwise the highest value is returned; for example,
                    ' positions 1, 2 and 5 give 5.
                    If IsDBNull(dstManList.Tables(0).Rows(0).Item("OrderPosition")) Then
                        iReturn = 0
                    Else
                        iReturn = dstManList.Tables(0).Rows(0).Item("OrderPosition")
                    End If
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return iReturn
    End Function

    ' Checks the Order position of consignments in a manifest and refreshes them if not.
    Public Shared Function UniqueOrderPosition(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Renumbers the manifest's lines to 1..n in their current order, with ID breaking ties.
        ' Returns False when at least one row was renumbered. Returns True when nothing needed
        ' changing, the manifest ID is 0 or less, the query fails or there are no lines.
        Dim bReturn As Object = True
        If lManifestID <= 0 Then
            Return True
        End If
        Try
            Dim sSQL As String = ""
            Dim dstOrders As DataSet
            Dim iCounter As Integer = 0

            sSQL = "SELECT ID, OrderPosition FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
            ' Sorting by ID after OrderPosition fixes the order when two lines share a position;
            ' for example, IDs 2 and 9 both at position 3 keep 2 before 9.
            sSQL += " ORDER BY OrderPosition, ID "
            dstOrders = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dstOrders) = DBConnector.TrueFalseErrorType.Error Then
                Return True
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dstOrders) = DBConnector.TrueFalseErrorType.True Then
                Return True
            End If

            For Each drwOrder As DataRow In dstOrders.Tables(0).Rows

                iCounter = iCounter + 1
                ' Example: positions 1, 3, 3, 5 on IDs 4, 2, 9, 1 are compared with counters 1 to
                ' 4. ID 2 is set to 2, ID 9 stays at 3 and ID 1 is set to 4. Each correction is
                ' its own ExecSQL call, and its result is not checked.
                If drwOrder.Item("OrderPosition") <> iCounter Then
                    bReturn = False
                    sSQL = " UPDATE TMS_ManifestLine SET OrderPosition = " & iCounter
                    sSQL &= " WHERE TMS_ManifestLine.ID = " & drwOrder("ID")
                    typConnection.dbcConnector.ExecSQL(sSQL)
                End If

            Next
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Tests whether the consignment has a manifest line whose ManifestType is in the given list,
    ''' limited to one item line when lCNItemLineID is above 0. Returns True only when a row is
    ''' found; errors and exceptions give False.
    ''' </summary>
    Public Shared Function DoesManifestLineTypeExist(ByVal lConsignmentID As Long, ByVal lstManifestLineTypes As List(Of e_ManifestType), _
                               ByVal typConnection As clsConnectionVars, Optional ByVal lCNItemLineID As Long = 0) As Boolean
        Try
            Dim sSQL As String
            Dim dstManifest As DataSet
            Dim bFirst As Boolean = True

            sSQL = " SELECT TOP 1 ID FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID
            sSQL += " AND ManifestType IN("
            Dim lType As Integer
            ' Each enum value is read as an Integer, and bFirst adds a comma before every value
            ' except the first; for example, two types with values 2 and 5 give "IN(2, 5) ".
            For Each lType In lstManifestLineTypes

                ' If not first time round the loop output a comma.
                If bFirst = False Then
                    sSQL = sSQL & ", "
                End If

                ' Add the current type to the list separated by commas.
                sSQL = sSQL & lType
                bFirst = False

            Next
            sSQL = sSQL & ") "

            ' Zero, the default, leaves the search open across all item lines of the consignment.
            If lCNItemLineID > 0 Then
                sSQL += " AND CNItemLineID = " & lCNItemLineID
            End If

            dstManifest = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim elsResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstManifest)
            If elsResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                DoesManifestLineTypeExist = False
            ElseIf elsResult = DBConnector.TrueFalseErrorType.False Then
                DoesManifestLineTypeExist = True
            Else
                DoesManifestLineTypeExist = False
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            DoesManifestLineTypeExist = False
        End Try

    End Function

#End Region

End Class
