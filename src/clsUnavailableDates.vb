' Reads and writes rows of the UnavailableDates table, where each row marks one date as
' unavailable for a warehouse, work centre, shift, depot pair, debtor or sender/receiver. In the
' availability checks, an ID of 0 in those columns acts as a wildcard. The GetSQL_ methods build
' SQL text, the connector held by clsConnectionVars runs it, and Populate_UnavailableDates turns
' rows back into cls_UnavailableDates objects. Availability is checked either straight against the
' database (IsShiftAvailable, Get_UnavailableDateCount, GetUnavailableStatus_ByDate) or against a
' date-keyed dictionary that Get_AllUnavailableDates loads once and that is then passed to
' ThisDayUnavailable or GetAllAvailableDays. Each method catches its own exceptions, reports them
' through the connection's handler and returns its default result instead of throwing.
Imports System.Text
Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Holds only Shared functions and keeps no state of its own; every call carries its connection and
''' error handler in typConnection.
''' </summary>
Public Class clsUnavailableDates

#Region "Functions relating to the Popluation of the UnavailableDates Objects from a Dataset."

    '********************************************************************************************
    '**
    '** Description: Populates the UnavailableDates Object from the Dataset.
    '** Arguments  : None
    '** Returns    : Typ_UnavailableDate
    '** Created    : 20/08/2012
    '**
    '********************************************************************************************
    Public Shared Function Populate_UnavailableDates(ByVal dtsDataset As DataSet, _
                                                       ByVal typConnection As clsConnectionVars, _
                                                       Optional ByVal lRow As Long = 0) As cls_UnavailableDates

        ' Returned as is when the dataset is empty or the query failed, so callers get a default
        ' object rather than Nothing.
        Dim typ_UnavailableDate As New cls_UnavailableDates

        Try
            ' The connector's result is read as 1 for an empty dataset, 0 when rows exist and -1
            ' when the query failed; any other value falls through and the default object is
            ' returned.
            Select Case CInt(typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                Case 1
                    'Reached the end of the DataSet return nothing!!
                Case 0
                    ' lRow picks the row, which lets Get_AllUnavailableDates walk every row of one
                    ' dataset through this method; other callers take the default row 0.
                    With dtsDataset.Tables(0).Rows(lRow)
                        'must be a record to work with!!
                        typ_UnavailableDate.ID = .Item("ID")
                        typ_UnavailableDate.WarehouseID = .Item("WarehouseID")
                        ' Only DateDayUnavail, EnteredDate and LastUpdated are checked for DBNull.
                        ' A null in any other column makes its assignment throw, which the Catch
                        ' reports, and the object comes back filled only up to that column.
                        If Not IsDBNull(.Item("DateDayUnavail")) Then typ_UnavailableDate.DateDayUnavail = .Item("DateDayUnavail")
                        typ_UnavailableDate.WorkCentreID = .Item("WorkCentreID")
                        typ_UnavailableDate.ShiftID = .Item("ShiftID")
                        typ_UnavailableDate.UnavailReasonID = .Item("UnavailReasonID")
                        typ_UnavailableDate.PercentDayUnavail = .Item("PercentDayUnavail")
                        typ_UnavailableDate.EnteredByID = .Item("EnteredByID")
                        If Not IsDBNull(.Item("EnteredDate")) Then typ_UnavailableDate.EnteredDate = .Item("EnteredDate")
                        typ_UnavailableDate.LastUserID = .Item("LastUserID")
                        If Not IsDBNull(.Item("LastUpdated")) Then typ_UnavailableDate.LastUpdated = .Item("LastUpdated")
                        typ_UnavailableDate.Active = .Item("Active")
                        typ_UnavailableDate.TypeID = .Item("TypeID")
                        typ_UnavailableDate.SenderDepotID = .Item("SenderDepotID")
                        typ_UnavailableDate.ReceiverDepotID = .Item("ReceiverDepotID")
                        typ_UnavailableDate.DebtorID = .Item("DebtorID")
                        typ_UnavailableDate.SenderReceiverID = .Item("SenderReceiverID")
                    End With
                Case -1
                    'Log the Error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typ_UnavailableDate

    End Function

    '********************************************************************************************
    '**
    '** Description: Update the UnavailableDates record.
    '** Arguments  : cls_UnavailableDates object to be updated into the table.
    '** Returns    : True / False
    '** Created    : 6/09/2019 
    '**
    '********************************************************************************************
    Public Shared Function Update_UnavailableDates(ByVal typ_UnavailableDates As cls_UnavailableDates, _
                                                   ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnUpdated As Boolean = False

        Try

            Dim strSQL As String = ""
            ' If building the statement failed, GetSQL_Update_UnavailableDates returns a
            ' LogCriticalError call instead, and the ExecSQL below runs that.
            strSQL = GetSQL_Update_UnavailableDates(typ_UnavailableDates, typConnection)

            ' ExecSQL's Boolean is taken as the success flag; a False also makes the method log
            ' the connector's stored exception.
            blnUpdated = typConnection.dbcConnector.ExecSQL(strSQL)

            If blnUpdated = False Then
                'Log the Error.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return blnUpdated

    End Function

    '********************************************************************************************
    '**
    '** Description: Insert the UnavailableDates record.
    '** Arguments  : cls_UnavailableDates object to be inserted into the table.
    '** Returns    : True / False
    '** Created    : 6/09/2019 
    '**
    '********************************************************************************************
    Public Shared Function Insert_UnavailableDates(ByVal typ_UnavailableDates As cls_UnavailableDates, _
                                                   ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnInserted As Boolean = False

        Try

            Dim strSQL As String = ""
            ' As with the update, a failure while building yields a LogCriticalError call, which
            ' is then executed in place of the INSERT.
            strSQL = GetSQL_Insert_UnavailableDates(typ_UnavailableDates, typConnection)

            blnInserted = typConnection.dbcConnector.ExecSQL(strSQL)

            ' Runs only when the insert succeeded and the manufacturing module is installed. It
            ' then sets DefaultDailyQty to 0 on every active production line day on the
            ' unavailable date whose linked year is active and whose quantity is above zero,
            ' regardless of warehouse or work centre.
            If blnInserted And clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ICSMFG, typConnection, False) Then
                'set DefaultDailyQty for this unavailable day to 0
                strSQL = "UPDATE MFG_ProductionLineDay SET DefaultDailyQty = 0 FROM MFG_ProductionLineDay "
                strSQL &= " INNER JOIN MFG_ProductionLineYear ON MFG_ProductionLineYear.ID = MFG_ProductionLineDay.ProductionLineYearID "
                strSQL &= " AND MFG_ProductionLineDay.Active = 1 AND MFG_ProductionLineYear.Active = 1 AND MFG_ProductionLineDay.DefaultDailyQty > 0 "
                ' The date filter sits in the inner join's ON clause together with the Active and
                ' quantity tests, which restricts the updated rows the same way a WHERE would.
                strSQL &= " AND MFG_ProductionLineDay.DayDate = " & typConnection.dbcConnector.Date2SQL(typ_UnavailableDates.DateDayUnavail)

                ' This result replaces the insert's, so a failed quantity update reports the whole
                ' call as False even though the UnavailableDates row has already been written.
                blnInserted = typConnection.dbcConnector.ExecSQL(strSQL)
            End If

            If blnInserted = False Then
                'Log the Error.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return blnInserted
    End Function

    ''' <summary>
    ''' Looks for another active entry with exactly the same dimension IDs and calendar day; unlike
    ''' the availability checks, a 0 here matches only 0, not any value.
    ''' </summary>
    Public Shared Function IsExist_UnavailableDate(ByVal typ_UnavailableDate As cls_UnavailableDates, _
                                                   ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnExists As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 ID FROM [UnavailableDates] "
            strSQL &= " WHERE WarehouseID = " & typ_UnavailableDate.WarehouseID
            strSQL &= " AND WorkCentreID = " & typ_UnavailableDate.WorkCentreID
            strSQL &= " AND ShiftID = " & typ_UnavailableDate.ShiftID
            strSQL &= " AND UnavailReasonID = " & typ_UnavailableDate.UnavailReasonID
            strSQL &= " AND SenderDepotID = " & typ_UnavailableDate.SenderDepotID
            strSQL &= " AND ReceiverDepotID = " & typ_UnavailableDate.ReceiverDepotID
            strSQL &= " AND DebtorID = " & typ_UnavailableDate.DebtorID
            strSQL &= " AND SenderReceiverID = " & typ_UnavailableDate.SenderReceiverID
            ' DATEADD(dd,0,DATEDIFF(DD,0,x)) strips the time from the stored value, so an entry
            ' saved at 14:30 on a day still matches that day.
            strSQL &= " AND DATEADD(dd,0,DATEDIFF(DD,0,DateDayUnavail)) = " & typConnection.dbcConnector.Date2SQL(typ_UnavailableDate.DateDayUnavail)
            strSQL &= " AND [Active] = 1 "
            ' Excluding the object's own ID lets an edited record be saved without finding itself
            ' as a duplicate.
            strSQL &= " AND ID <> " & typ_UnavailableDate.ID 'Check for changes on existing record

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case CInt(typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                Case 1
                    blnExists = False
                Case 0
                    blnExists = True
                Case -1
                    'Log the Error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error counts as existing, so a caller that refuses duplicates also
                    ' refuses to save when the check could not run.
                    blnExists = True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            ' An exception is treated the same way as a query error and reports the entry as
            ' existing.
            blnExists = True
        End Try

        Return blnExists
    End Function

    ''' <summary>
    ''' Returns False, and fills sReasonCode and sReasonText from the first returned row, when an
    ''' entry of the given type falls on the shift's reporting date and applies to the warehouse,
    ''' work centre and shift. Otherwise it returns True.
    ''' </summary>
    Public Shared Function IsShiftAvailable(ByVal dtShiftStartOnDate As Date, _
                                            ByVal lWarehouseID As Long, _
                                            ByVal lWorkCentreID As Long, _
                                            ByVal lShiftID As Long, _
                                            ByVal typConnection As clsConnectionVars,
                                            ByVal unavailableDateType As e_UnavailableDateType, _
                                            Optional ByRef sReasonCode As String = "",
                                            Optional ByRef sReasonText As String = "") As Boolean
        Dim blnAvailable As Boolean = True
        Try
            Dim strSQL As String = ""
            Dim strJoin As String = ""

            'get reporting date when the current shift starts
            strJoin = " LEFT JOIN Shift ON Shift.ID = UnavailableDates.ShiftID "

            ' With a shift given, ThisShift is the requested Shift row. It joins to entries for
            ' all shifts (ShiftID 0) and to entries for that same shift, so its
            ' ReportingDateAdjust can move the entry's date.
            If lShiftID > 0 Then
                strJoin &= " LEFT JOIN "
                strJoin &= " ( "
                strJoin &= "    SELECT "
                strJoin &= "    * "
                strJoin &= "    FROM Shift "
                strJoin &= "    WHERE ID = " & lShiftID.ToString
                strJoin &= " ) AS ThisShift "
                strJoin &= " ON (ThisShift.ID = " & lShiftID.ToString & " AND UnavailableDates.ShiftID = 0) "
                strJoin &= "     OR (ThisShift.ID = UnavailableDates.ShiftID AND UnavailableDates.ShiftID <> 0) "
                strJoin &= " WHERE "
                ' The entry date is moved back by the shift's ReportingDateAdjust before whole
                ' days are compared with the shift start. For example, with adjust 1, an entry on
                ' the 11th and a shift starting on the 10th: 11 - 1 = 10, DATEDIFF is 0, so it
                ' clashes. Rows that found no ThisShift use an adjust of 0.
                strJoin &= " DATEDIFF(d,DATEADD(d,-ISNULL(ThisShift.ReportingDateAdjust,0),[DateDayUnavail])," & typConnection.dbcConnector.Date2SQL(dtShiftStartOnDate) & ")=0 "
            Else
                ' Without a shift, the entry date is compared in whole days with the shift start
                ' and no adjustment.
                strJoin &= " WHERE DATEDIFF(d,[DateDayUnavail]," & typConnection.dbcConnector.Date2SQL(dtShiftStartOnDate) & ")=0 "
            End If

            'WarehouseID
            If lWarehouseID > 0 Then
                ' An entry with WarehouseID 0 applies to every warehouse; an argument of 0 or less
                ' adds no condition, so entries for any warehouse count.
                strJoin &= " AND ([WarehouseID]=0 OR [WarehouseID]= " & lWarehouseID.ToString & ") "
            End If
            'WorkCentreID
            If lWorkCentreID > 0 Then
                ' Work centre filtering follows the same rule: 0 in the entry means all, and 0 in
                ' the argument means no filter.
                strJoin &= " AND ([WorkCentreID]=0 OR [WorkCentreID]= " & lWorkCentreID.ToString & ") "
            End If
            'ShiftID
            If lShiftID > 0 Then
                ' Shift filtering follows the same rule, with entries for ShiftID 0 covering every
                ' shift.
                strJoin &= " AND ([ShiftID]=0 OR [ShiftID]= " & lShiftID.ToString & ") "
            End If

            ' The enum is appended as its numeric value, so only entries of the requested type can
            ' clash.
            strJoin &= " AND TypeId = " & unavailableDateType

            'Query
            strSQL = GetSQL_UnavailableDates(typConnection, strJoin)

            ' strSQL is the subquery from GetSQL_UnavailableDates aliased as UnavailableDates,
            ' followed by the joins and WHERE built above. That is why they refer to
            ' UnavailableDates.ShiftID, and why ReasonCode and ReasonDesc come from its Param
            ' join.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case CInt(typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                ' On a query error the shift stays available, because blnAvailable keeps its
                ' initial True.
                Case -1
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
                ' Only the first returned row supplies the reason; the query has no ORDER BY, so
                ' with several clashes the database decides which row that is.
                Case 0
                    'not empty, there is a clash
                    sReasonCode = dtsDataset.Tables(0).Rows(0).Item("ReasonCode").ToString
                    sReasonText = dtsDataset.Tables(0).Rows(0).Item("ReasonDesc").ToString
                    blnAvailable = False
                Case 1
                    'empty, no clash, continue the code (exit function)
                Case Else
                    'Unhandled return value
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return blnAvailable
    End Function

    ''' <summary>
    ''' Builds the INSERT text. ID is not among the columns, and LastUpdated comes from the server's
    ''' getdate() rather than from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_UnavailableDates(ByVal typ_UnavailableDate As cls_UnavailableDates, _
                                         ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typ_UnavailableDate

                strSQL = " INSERT INTO [UnavailableDates] "
                strSQL &= " ( "
                strSQL &= "  [WarehouseID] "
                strSQL &= ", [DateDayUnavail] "
                strSQL &= ", [WorkCentreID] "
                strSQL &= ", [ShiftID] "
                strSQL &= ", [UnavailReasonID] "
                strSQL &= ", [PercentDayUnavail] "
                strSQL &= ", [EnteredByID] "
                strSQL &= ", [EnteredDate] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [Active] "
                strSQL &= ", [TypeID] "
                strSQL &= ", [SenderDepotID] "
                strSQL &= ", [ReceiverDepotID] "
                strSQL &= ", [DebtorID] "
                strSQL &= ", [SenderReceiverID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .WarehouseID
                ' Dates pass through the connector's Date2SQL, while numeric fields are appended
                ' directly to the text.
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateDayUnavail)
                strSQL &= ", " & .WorkCentreID
                strSQL &= ", " & .ShiftID
                strSQL &= ", " & .UnavailReasonID
                strSQL &= ", " & .PercentDayUnavail
                strSQL &= ", " & .EnteredByID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strSQL &= ", " & .LastUserID
                strSQL &= ", getdate() "
                strSQL &= ", " & .Active
                strSQL &= ", " & .TypeID
                strSQL &= ", " & .SenderDepotID
                strSQL &= ", " & .ReceiverDepotID
                strSQL &= ", " & .DebtorID
                strSQL &= ", " & .SenderReceiverID
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' If building fails, the returned text calls LogCriticalError with the method name, so
            ' a caller that executes it runs that procedure instead of a partial INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Overwrites every column of the row matching the object's ID, including EnteredByID and
    ''' EnteredDate, so the object must still carry the original values of fields that should not
    ''' change. LastUpdated again comes from getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_UnavailableDates(ByVal typ_UnavailableDate As cls_UnavailableDates, _
                                         ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typ_UnavailableDate
                strSQL = " UPDATE [UnavailableDates] "
                strSQL &= " SET "
                strSQL &= "  [WarehouseID] = " & .WarehouseID
                strSQL &= ", [DateDayUnavail] = " & typConnection.dbcConnector.Date2SQL(.DateDayUnavail)
                strSQL &= ", [WorkCentreID] = " & .WorkCentreID
                strSQL &= ", [ShiftID] = " & .ShiftID
                strSQL &= ", [UnavailReasonID] = " & .UnavailReasonID
                strSQL &= ", [PercentDayUnavail] = " & .PercentDayUnavail
                strSQL &= ", [EnteredByID] = " & .EnteredByID
                strSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strSQL &= ", [LastUserID] = " & .LastUserID
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [Active] = " & .Active
                strSQL &= ", [TypeID] = " & .TypeID
                strSQL &= ", [SenderDepotID] = " & .SenderDepotID
                strSQL &= ", [ReceiverDepotID] = " & .ReceiverDepotID
                strSQL &= ", [DebtorID] = " & .DebtorID
                strSQL &= ", [SenderReceiverID] = " & .SenderReceiverID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: a LogCriticalError call replaces the unfinished
            ' UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Removes the row outright by ID, whereas the queries elsewhere only filter on the Active
    ''' flag; this method returns the text and does not execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_UnavailableDates(ByVal typ_UnavailableDate As cls_UnavailableDates, _
                                         ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [UnavailableDates] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typ_UnavailableDate.ID
        Catch ex As Exception
            ' Same LogCriticalError fallback as the other builders.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Wraps the column list in a subquery aliased as UnavailableDates, so sCondition can filter or
    ''' join on ReasonCode and ReasonDesc like ordinary columns. sCondition must bring its own
    ''' WHERE, JOIN or ORDER BY keyword; an empty one returns all rows.
    ''' </summary>
    Public Shared Function GetSQL_UnavailableDates(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT * FROM ("
            strSQL &= "  SELECT "
            strSQL &= "  UND.[ID] "
            strSQL &= ", UND.[WarehouseID] "
            strSQL &= ", UND.[DateDayUnavail] "
            strSQL &= ", UND.[WorkCentreID] "
            strSQL &= ", UND.[ShiftID] "
            strSQL &= ", UND.[UnavailReasonID] "
            strSQL &= ", Param.Code as ReasonCode "
            strSQL &= ", Param.Description as ReasonDesc "
            strSQL &= ", UND.[PercentDayUnavail] "
            strSQL &= ", UND.[EnteredByID] "
            strSQL &= ", UND.[EnteredDate] "
            strSQL &= ", UND.[LastUserID] "
            strSQL &= ", UND.[LastUpdated] "
            strSQL &= ", UND.[Active] "
            strSQL &= ", UND.[TypeID] "
            strSQL &= ", UND.[SenderDepotID] "
            strSQL &= ", UND.[ReceiverDepotID] "
            strSQL &= ", UND.[DebtorID] "
            strSQL &= ", UND.[SenderReceiverID] "
            strSQL &= " FROM [UnavailableDates] UND "
            ' The LEFT JOIN keeps entries whose UnavailReasonID has no Param row, giving them a
            ' null ReasonCode and ReasonDesc.
            strSQL &= " LEFT JOIN Param ON Param.ID = UND.UnavailReasonID "
            strSQL &= " ) AS UnavailableDates "
            strSQL &= sCondition

        Catch ex As Exception
            ' Same LogCriticalError fallback, so a failed build still yields executable text.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL

    End Function

    Public Shared Function Get_UnavailableDate(ByVal lUnavailableDateID As Long, _
                                               ByVal typConnection As clsConnectionVars) As cls_UnavailableDates

        Dim typ_UnavailableDate As New cls_UnavailableDates
        Try
            ' Delegates to the string overload with an ID filter; the New object created above is
            ' returned only if this call throws.
            typ_UnavailableDate = Get_UnavailableDate(" WHERE [ID] = " & lUnavailableDateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typ_UnavailableDate

    End Function

    ''' <summary>
    ''' Counts active entries of the given type on the date where each of the four IDs matches
    ''' either the argument or 0 (meaning all). For example, an entry with SenderDepotID 0 and
    ''' DebtorID 7 counts for any sender depot but only for debtor 7.
    ''' </summary>
    Public Shared Function Get_UnavailableDateCount(ByVal dteStartDate As Date, ByVal eTypeId As e_UnavailableDateType, ByVal iSenderDepotID As Integer,
                                                    ByVal iReceiverDepotID As Integer, ByVal iDebtorID As Integer, ByVal iSenderReceiverID As Integer,
                                                    typConnection As clsConnectionVars) As Integer
        Dim iCount As Integer = 0
        Try
            Dim sbSQL As New StringBuilder
            sbSQL.AppendLine("SELECT COUNT(DateDayUnavail) AS NoRecords")
            sbSQL.AppendLine(" FROM UnavailableDates")
            sbSQL.AppendLine(" WHERE TypeID = " & eTypeId)
            sbSQL.AppendLine(" AND ( SenderDepotID = " & iSenderDepotID & " OR SenderDepotID = 0 )")
            sbSQL.AppendLine(" AND ( ReceiverDepotID = " & iReceiverDepotID & " OR ReceiverDepotID = 0 )")
            sbSQL.AppendLine(" AND ( DebtorID = " & iDebtorID & " OR DebtorID = 0 )")
            sbSQL.AppendLine(" AND ( SenderReceiverID = " & iSenderReceiverID & " OR SenderReceiverID = 0 )")
            ' The argument's time is dropped and the column is compared exactly, without the time
            ' stripping used in IsExist_UnavailableDate.
            sbSQL.AppendLine(" AND DateDayUnavail = " & typConnection.dbcConnector.Date2SQL(dteStartDate.Date))
            sbSQL.AppendLine(" AND [Active] = 1")

            Dim strSQL As String = sbSQL.ToString
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case CInt(typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                ' COUNT without GROUP BY always returns one row, so this is the normal path and
                ' case 1 leaves the count at 0.
                Case 0
                    iCount = dtsDataset.Tables(0).Rows(0).Item("NoRecords")
                Case 1
                    '"No Record"
                Case -1
                    'Log the Error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return iCount
    End Function

    Public Shared Function Get_UnavailableDate(ByVal sSearchClause As String, _
                                               ByVal typConnection As clsConnectionVars) As cls_UnavailableDates

        Dim typ_UnavailableDate As New cls_UnavailableDates
        Try

            Dim strSQL As String = ""
            ' Any search text is accepted; the subquery alias lets it use ReasonCode and
            ' ReasonDesc.
            strSQL = GetSQL_UnavailableDates(typConnection, sSearchClause)

            ' Populate_UnavailableDates reads only row 0, so with several matches the first one
            ' returned wins, and with none the default object comes back.
            typ_UnavailableDate = Populate_UnavailableDates(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typ_UnavailableDate

    End Function

    ''' <summary>
    ''' Resolves the status of one date. It takes the first active entry on that day for the
    ''' warehouse or for all warehouses; failing that, it takes the input values with ID, Active and
    ''' UnavailReasonID cleared. With bCheckMFGWeekend, a date without a reason that falls on a
    ''' non-working weekend day gets the default UNAVAILABLE_REASON parameter.
    ''' </summary>
    Public Shared Function GetUnavailableStatus_ByDate(ByVal typUnavailableDate As cls_UnavailableDates,
                                                ByVal typConnection As clsConnectionVars, _
                                                ByVal bCheckMFGWeekend As Boolean) As cls_UnavailableDates
        Dim typUnavailDate As New cls_UnavailableDates
        Try
            Dim strSQL As String = ""
            Dim strCondition As String = ""
            Dim dtsDataset As DataSet
            Dim typMFGReason As New ManageParameters.cls_Param
            Dim iNumWorkDays As Integer
            Dim dtCurrentDate As Date = typUnavailableDate.DateDayUnavail
            Dim blnIsWeekend As Boolean = False

            Dim clsDefaultVariable As New clsDefaultValueVar(typConnection, "MFG_JOB")
            Dim sNumWorkDays As String = clsDefaultVariable.GetValue("MFG_NUM_WORKING_DAYS", clsDefaultValueVar.EnumReturnValue.DefaultValue)
            ' Val turns a missing or non-numeric default into 0, which disables the weekend check
            ' below.
            iNumWorkDays = Val(sNumWorkDays)


            ' Dates are compared exactly here, unlike the day-part match in
            ' IsExist_UnavailableDate.
            strCondition = " Where DateDayUnavail = " & typConnection.dbcConnector.Date2SQL(dtCurrentDate)
            strCondition &= " AND Active = 1 "
            If typUnavailableDate.WarehouseID > 0 Then
                strCondition &= " AND (WarehouseID = 0 OR WarehouseID = " & typUnavailableDate.WarehouseID & ")"
            End If
            strSQL = GetSQL_UnavailableDates(typConnection, strCondition)

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            If dtsDataset.Tables(0).Rows.Count > 0 Then
                ' Populate_UnavailableDates reads row 0, and the query has no ORDER BY, so with
                ' several matching entries the database's first row is used.
                typUnavailDate = Populate_UnavailableDates(dtsDataset, typConnection)
            Else
                ' Without a match, the input values are reused and ID, Active and UnavailReasonID
                ' are cleared, so the result reads as an available day.
                typUnavailDate = typUnavailableDate
                typUnavailDate.ID = 0
                typUnavailDate.Active = DBConnector.YesNoType.No
                typUnavailDate.UnavailReasonID = 0
            End If


            ' The weekend rule runs only when no entry supplied a reason. With 5 or fewer working
            ' days both Saturday and Sunday count as weekend; with 6 only Sunday does; with 7 or
            ' more neither does. For example, a value of 6 on a Saturday leaves blnIsWeekend
            ' False.
            If typUnavailDate.UnavailReasonID = 0 And bCheckMFGWeekend Then
                blnIsWeekend = False
                If iNumWorkDays > 0 Then
                    If dtCurrentDate.DayOfWeek = DayOfWeek.Saturday And iNumWorkDays <= 5 Then
                        blnIsWeekend = True
                    End If

                    If dtCurrentDate.DayOfWeek = DayOfWeek.Sunday And iNumWorkDays <= 6 Then
                        blnIsWeekend = True
                    End If
                End If

                If blnIsWeekend = True Then
                    ' The first UNAVAILABLE_REASON parameter under the given sort, with the
                    ' default placed first, becomes the weekend reason.
                    typMFGReason = typConnection.prmParameters.GetParamClass("UNAVAILABLE_REASON", ManageParameters.SearchParam_SortByTypes.NumField1, ManageParameters.enumSortOptionIDs.SortOption_DefaultFirst)
                    If typMFGReason.ID = 0 Then
                        typConnection.chlHandler.MLMsg_Handler("clsUnavailableDays_1", MsgBoxStyle.Exclamation)
                        ' With no such parameter configured, the user is warned and Nothing is
                        ' returned, so callers must test for Nothing before reading the result.
                        Return Nothing
                    Else
                        typUnavailDate.UnavailReasonID = typMFGReason.ID
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typUnavailDate
    End Function

    ''' <summary>
    ''' Loads entries and groups them by DateDayUnavail; the SortedDictionary keeps its keys in date
    ''' order and each list keeps rows in query order.
    ''' </summary>
    Public Shared Function Get_AllUnavailableDates(ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal sSearchClause As String = "") As SortedDictionary(Of Date, List(Of cls_UnavailableDates))

        Dim sdglDictonary As New SortedDictionary(Of Date, List(Of cls_UnavailableDates))
        Try

            Dim strSQL As String = ""

            ' The keyword tests look for upper-case words with spaces around them. A caller's own
            ' WHERE therefore stops the default Active = 1 filter from being added, and that
            ' caller must filter on Active itself; an ORDER BY is appended only when none is
            ' present.
            If Not sSearchClause.ToUpper.Contains(" WHERE ") Then
                sSearchClause &= " WHERE [Active] = 1 "
            End If

            If Not sSearchClause.ToUpper.Contains(" ORDER BY ") Then
                sSearchClause &= " ORDER BY DateDayUnavail"
            End If

            strSQL = GetSQL_UnavailableDates(typConnection, sSearchClause)

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim currObject As cls_UnavailableDates

            ' Each row goes through Populate_UnavailableDates with its index, so one dataset
            ' serves the whole loop.
            For lLoop As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                currObject = Populate_UnavailableDates(dtsData, typConnection, lLoop)
                ' Keys are the full stored DateTime values. ThisDayUnavailable and
                ' GetAllAvailableDays look up midnight dates, so they find only entries whose time
                ' part is zero.
                If sdglDictonary.ContainsKey(currObject.DateDayUnavail) Then
                    sdglDictonary(currObject.DateDayUnavail).Add(currObject)
                Else
                    Dim lstObject As List(Of cls_UnavailableDates) = New List(Of cls_UnavailableDates)
                    lstObject.Add(currObject)
                    sdglDictonary.Add(currObject.DateDayUnavail, lstObject)
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sdglDictonary

    End Function

    ''' <summary>
    ''' Checks if a shift is actually available
    ''' </summary>
    ''' <returns>True=Available, False=Not Available</returns>
    Public Shared Function ThisDayUnavailable(dtDate As Date, _
                                              lWarehouseID As Long, _
                                              lWorkCentreID As Long, _
                                              typShift As cls_Shift, _
                                              sdglUnavailableDates As SortedDictionary(Of Date, List(Of cls_UnavailableDates)), _
                                              typConnection As clsConnectionVars, _
                                              Optional ByRef lUnavailableDateID As Long = 0) As Boolean
        ' Starts as True, meaning available. It turns False at the first entry on the check date
        ' that matches warehouse, work centre and shift, where 0 on either side matches anything,
        ' and that entry's ID is handed back through lUnavailableDateID.
        Dim blnContinue As Boolean = True
        Try

            Dim dtCheckDate As Date
            If typShift.ID > 0 Then
                ' A real shift moves the date forward by its ReportingDateAdjust, so with adjust 1
                ' a shift starting on the 10th looks up entries of the 11th. This matches
                ' IsShiftAvailable, which subtracts the adjust from the entry date instead.
                dtCheckDate = dtDate.AddDays(typShift.ReportingDateAdjust)
            Else
                dtCheckDate = dtDate.Date
            End If

            ' The lookup uses the date part, so any time carried in dtDate or left after AddDays
            ' is ignored.
            If sdglUnavailableDates.ContainsKey(dtCheckDate.Date) Then
                Dim lstUnavailableDates As List(Of cls_UnavailableDates) = sdglUnavailableDates(dtCheckDate.Date)
                For Each typUnavailableDates In lstUnavailableDates
                    If (typUnavailableDates.WarehouseID = lWarehouseID Or typUnavailableDates.WarehouseID = 0 Or lWarehouseID = 0) AndAlso _
                       (typUnavailableDates.WorkCentreID = lWorkCentreID Or typUnavailableDates.WorkCentreID = 0 Or lWorkCentreID = 0) AndAlso _
                       (typUnavailableDates.ShiftID = typShift.ID Or typUnavailableDates.ShiftID = 0 Or typShift.ID = 0) Then
                        blnContinue = False
                        lUnavailableDateID = typUnavailableDates.ID
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return blnContinue

    End Function

    ''' <summary>
    ''' Lists the days of the given month that have no key in the unavailable-date dictionary,
    ''' skipping Saturdays and Sundays unless bIncludeWeekends is set.
    ''' </summary>
    Public Shared Function GetAllAvailableDays(iYear As Integer, iMonth As Integer,
                                               ByVal sdglUnavailableDates As SortedDictionary(Of Date, List(Of cls_UnavailableDates)),
                                               ByVal typConnection As clsConnectionVars,
                                               ByVal eUnavailableDateType As e_UnavailableDateType,
                                               Optional bIncludeWeekends As Boolean = False) As List(Of Date)
        Dim lstAvailableDays As New List(Of Date)
        Try
            Dim dtCheckDate As New Date(iYear, iMonth, 1)
            If sdglUnavailableDates Is Nothing Then
                ' Without a dictionary, active entries of the given type in that month are loaded;
                ' the WHERE passed here stops Get_AllUnavailableDates from adding its own Active
                ' filter.
                sdglUnavailableDates = clsUnavailableDates.Get_AllUnavailableDates(typConnection, " WHERE [Active] = 1 AND TypeID = " & eUnavailableDateType & " AND MONTH(DateDayUnavail) = " & iMonth.ToString & " AND YEAR(DateDayUnavail) = " & iYear.ToString)
            End If

            ' Starts on the first of the month and stops once AddDays crosses into the next month,
            ' giving 30 passes for a 30-day month.
            While dtCheckDate.Month = iMonth
                If bIncludeWeekends OrElse Not (dtCheckDate.DayOfWeek = DayOfWeek.Saturday Or dtCheckDate.DayOfWeek = DayOfWeek.Sunday) Then
                    ' Any entry on a date excludes that day, whatever its warehouse, work centre
                    ' or shift; dtCheckDate is at midnight, so only midnight keys match.
                    If sdglUnavailableDates IsNot Nothing AndAlso Not sdglUnavailableDates.ContainsKey(dtCheckDate) Then
                        lstAvailableDays.Add(dtCheckDate)
                    End If
                End If
                dtCheckDate = dtCheckDate.AddDays(1)
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstAvailableDays
    End Function

#End Region

End Class
