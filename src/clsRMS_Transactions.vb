''' <summary>
''' Builds and runs SQL that appends audit rows to RMS_Transactions, either one row from a record
''' object or many rows selected from reservations, transfers or a record's descendants.
''' Populate_RMS_Transactions fills an object from a record and the current handler user,
''' GetSQL_Insert_RMS_Transactions turns it into a single-row INSERT, and the two
''' InsertRMS_Transactions overloads run that SQL. The remaining builders only return text for the
''' caller to execute, and each writes the same eight columns in the same order. Transaction types
''' above 100 mean a group operation over child or descendant rows rather than one row. On an
''' exception, each builder returns an EXEC LogCriticalError statement instead of the insert.
''' </summary>
Public Class clsRMS_Transactions

#Region " Populate RMS_Transactions "

    ''' <summary>
    ''' Copies the record, signout, warehouse and location IDs from the record and stamps the
    ''' current time and the handler's user. ReferenceID is 0, and ID is never written by the
    ''' insert. If an exception occurs, the partly filled object is still returned after the handler
    ''' runs.
    ''' </summary>
    Public Shared Function Populate_RMS_Transactions(ByVal typRMS_Record As cls_RMS_Records, ByVal iTransactionType As Integer, ByVal typConnection As clsConnectionVars) As cls_RMS_Transactions
        Dim typRMS_Transactions As New cls_RMS_Transactions
        Try
            typRMS_Transactions.ID = 0
            typRMS_Transactions.RecordID = typRMS_Record.ID
            typRMS_Transactions.ReferenceID = 0
            typRMS_Transactions.TransactionDate = Now
            typRMS_Transactions.TransactionType = iTransactionType
            typRMS_Transactions.TransactionUserID = typConnection.chlHandler.UserID
            typRMS_Transactions.SignoutUserID = typRMS_Record.SignoutID
            typRMS_Transactions.WarehouseID = typRMS_Record.WarehouseID
            typRMS_Transactions.LocationID = typRMS_Record.LocationID
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return typRMS_Transactions
    End Function

    ''' <summary>
    ''' Runs the single-row insert through ExecTransaction and only returns its result. The other
    ''' overload uses ExecSQL and reports a false result to the handler itself.
    ''' </summary>
    Public Shared Function InsertRMS_Transactions(ByVal typRMS_Record As cls_RMS_Records, ByVal iTransactionType As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim typRMS_Transactions As New cls_RMS_Transactions
            Dim sSQL As String = ""
            typRMS_Transactions = Populate_RMS_Transactions(typRMS_Record, iTransactionType, typConnection)
            sSQL = GetSQL_Insert_RMS_Transactions(typRMS_Transactions, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts an object the caller has already filled in. A false result from ExecSQL is passed to
    ''' the error handler with the connector's last exception.
    ''' </summary>
    Public Shared Function InsertRMS_Transactions(ByVal typRMS_Transactions As cls_RMS_Transactions, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_RMS_Transactions(typRMS_Transactions, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Values are concatenated as bare numbers, and only the date goes through Date2SQL for
    ''' formatting. The column list and the VALUES list must stay in the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_RMS_Transactions(ByVal typRMS_Transactions As cls_RMS_Transactions, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typRMS_Transactions
                sReturn = " INSERT INTO [RMS_Transactions] "
                sReturn &= " ( "
                sReturn &= "  [RecordID] "
                sReturn &= ", [ReferenceID] "
                sReturn &= ", [TransactionDate] "
                sReturn &= ", [TransactionType] "
                sReturn &= ", [TransactionUserID] "
                sReturn &= ", [SignoutUserID] "
                sReturn &= ", [WarehouseID] "
                sReturn &= ", [LocationID] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & .RecordID
                sReturn &= ", " & .ReferenceID
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sReturn &= ", " & .TransactionType
                sReturn &= ", " & .TransactionUserID
                sReturn &= ", " & .SignoutUserID
                sReturn &= ", " & .WarehouseID
                sReturn &= ", " & .LocationID
                sReturn &= " ) "
            End With
        Catch err As Exception
            ' Replacing the text with a LogCriticalError call means a caller that executes the
            ' returned SQL logs the failure instead of running a half-built insert.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

#End Region

#Region " Populate RMS_Transactions for RMS_Reservations "

    ''' <summary>
    ''' Logs one row per matching reservation, with the reservation ID as ReferenceID, the reserving
    ''' user as SignoutUserID, and 0 for warehouse and location. sSQL_ReservationID is spliced in as
    ''' SQL text after the equals sign.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Reservation_Transactions(ByVal iTransactionType As eRMS_TransactionType, ByVal sSQL_ReservationID As String, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            sReturn &= " INSERT INTO RMS_Transactions " & vbCrLf
            sReturn &= "   ( RecordID " & vbCrLf
            sReturn &= "   , ReferenceID " & vbCrLf
            sReturn &= "   , TransactionDate " & vbCrLf
            sReturn &= "   , TransactionType " & vbCrLf
            sReturn &= "   , TransactionUserID " & vbCrLf
            sReturn &= "   , SignoutUserID " & vbCrLf
            sReturn &= "   , WarehouseID " & vbCrLf
            sReturn &= "   , LocationID ) " & vbCrLf
            sReturn &= " SELECT " & vbCrLf
            sReturn &= "     RMS_Reservations.RecordID " & vbCrLf
            sReturn &= "   , RMS_Reservations.ID AS ReferenceID " & vbCrLf
            sReturn &= "   , getdate() AS TransactionDate " & vbCrLf
            sReturn &= "   , " & iTransactionType & " AS TransactionType " & vbCrLf
            sReturn &= "   , " & typConnection.chlHandler.UserID & " AS TransactionUserID " & vbCrLf
            sReturn &= "   , RMS_Reservations.ReservedByID AS SignoutUserID " & vbCrLf
            sReturn &= "   , 0 AS WarehouseID " & vbCrLf
            sReturn &= "   , 0 AS LocationID " & vbCrLf
            sReturn &= " FROM  RMS_Reservations " & vbCrLf
            ' A type above 100 selects the child reservations of the given parent (type 105 gives
            ' WHERE ParentResID = x). Any other type selects the single reservation with that ID.
            If iTransactionType > 100 Then
                sReturn &= " WHERE RMS_Reservations.ParentResID = " & sSQL_ReservationID & vbCrLf
            Else
                sReturn &= " WHERE RMS_Reservations.ID = " & sSQL_ReservationID & vbCrLf
            End If
        Catch err As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds the insert for a reservation status change. With bDescendants, the logged type is the
    ''' update's type plus 100 (a type of 3 is logged as 103), which follows the group convention
    ''' the other builders test with "&gt; 100".
    ''' </summary>
    Public Shared Function GetSQL_Insert_Process_Transactions(ByVal typStatusUpdate As cls_RMS_StatusUpdate, ByVal bDescendants As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim iProcessFlag As Integer = 0
            If bDescendants Then iProcessFlag = 100
            With typStatusUpdate
                sReturn &= " INSERT INTO RMS_Transactions " & vbCrLf
                sReturn &= "   ( RecordID " & vbCrLf
                sReturn &= "   , ReferenceID " & vbCrLf
                sReturn &= "   , TransactionDate " & vbCrLf
                sReturn &= "   , TransactionType " & vbCrLf
                sReturn &= "   , TransactionUserID " & vbCrLf
                sReturn &= "   , SignoutUserID " & vbCrLf
                sReturn &= "   , WarehouseID " & vbCrLf
                sReturn &= "   , LocationID ) " & vbCrLf
                sReturn &= " SELECT " & vbCrLf
                sReturn &= "     RMS_Reservations.RecordID " & vbCrLf
                sReturn &= "   , RMS_Reservations.ID AS ReferenceID " & vbCrLf
                sReturn &= "   , getdate() AS TransactionDate " & vbCrLf
                sReturn &= "   , " & .TransactionType + iProcessFlag & " AS TransactionType " & vbCrLf
                sReturn &= "   , " & typConnection.chlHandler.UserID & " AS TransactionUserID " & vbCrLf
                sReturn &= "   , RMS_Reservations.ReservedByID AS SignoutUserID " & vbCrLf
                sReturn &= "   , 0 AS WarehouseID " & vbCrLf
                sReturn &= "   , 0 AS LocationID " & vbCrLf
                'Multiple Reservations for Multiple Records
                sReturn &= " FROM  RMS_Reservations " & vbCrLf
                ' In the group case, the logged reservations sit under ParentResID, and their
                ' record must be in the descendant tree that RMS_GetDescendants returns for
                ' RecordID. The list is then narrowed by the record's current status.
                If bDescendants Then
                    sReturn &= " WHERE [ID] IN " & vbCrLf
                    sReturn &= "   ( SELECT RMS_Reservations.ID " & vbCrLf
                    sReturn &= "     FROM RMS_Reservations " & vbCrLf
                    sReturn &= "     INNER JOIN dbo.RMS_GetDescendants(" & .RecordID & ", 0) AS Descendants "
                    sReturn &= "         ON Descendants.RecordID = RMS_Reservations.RecordID " & vbCrLf
                    sReturn &= "     INNER JOIN RMS_Records ON RMS_Records.ID = RMS_Reservations.RecordID " & vbCrLf
                    sReturn &= "     WHERE ParentResID = " & .ParentResID
                    Select Case .TransactionType
                        ' Pick takes records in the update's warehouse that are in storage or
                        ' receipted. Signout takes only Picked records, and Signin only SignedOut
                        ' ones. Any other type adds no status filter.
                        Case eRMS_TransactionType.Pick
                            sReturn &= "     AND RMS_Records.WarehouseID = " & .WarehouseID
                            sReturn &= "     AND ( RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
                            sReturn &= "        OR RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection)
                            sReturn &= "         ) "
                        Case eRMS_TransactionType.Signout
                            sReturn &= "     AND   RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection)
                        Case eRMS_TransactionType.Signin
                            sReturn &= "     AND   RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.SignedOut, typConnection)
                    End Select
                    sReturn &= "  ) " & vbCrLf
                Else
                    ' Without descendants, only the reservation named by ReservationID is logged.
                    sReturn &= " WHERE RMS_Reservations.ID = " & .ReservationID & vbCrLf
                End If
                'Single Reservations for Single Records
            End With
        Catch err As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Put-away rows carry 0 for ReferenceID and SignoutUserID, and take the warehouse and location
    ''' from the update.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PutAway_Transactions(ByVal typStatusUpdate As cls_RMS_StatusUpdate, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typStatusUpdate
                sReturn &= " INSERT INTO RMS_Transactions " & vbCrLf
                sReturn &= "   ( RecordID " & vbCrLf
                sReturn &= "   , ReferenceID " & vbCrLf
                sReturn &= "   , TransactionDate " & vbCrLf
                sReturn &= "   , TransactionType " & vbCrLf
                sReturn &= "   , TransactionUserID " & vbCrLf
                sReturn &= "   , SignoutUserID " & vbCrLf
                sReturn &= "   , WarehouseID " & vbCrLf
                sReturn &= "   , LocationID ) " & vbCrLf
                ' Above 100, the statement becomes INSERT ... SELECT over descendants; otherwise
                ' it is INSERT ... VALUES for the one record. The shared middle columns are
                ' written once, and the later test on the same condition closes whichever form was
                ' opened, so both tests must stay in step.
                If .TransactionType > 100 Then
                    'Multiple Putaway
                    sReturn &= " SELECT " & vbCrLf
                    sReturn &= "     Descendants.RecordID " & vbCrLf
                Else
                    'Single Putaway
                    sReturn &= " VALUES ( " & vbCrLf
                    sReturn &= "     " & .RecordID & vbCrLf
                End If
                sReturn &= "   , 0 " & vbCrLf
                sReturn &= "   , getdate() " & vbCrLf
                sReturn &= "   , " & .TransactionType & vbCrLf
                sReturn &= "   , " & typConnection.chlHandler.UserID & vbCrLf
                sReturn &= "   , 0 " & vbCrLf
                sReturn &= "   , " & .WarehouseID & vbCrLf
                sReturn &= "   , " & .LocationID & vbCrLf
                If .TransactionType > 100 Then
                    sReturn &= " FROM dbo.RMS_GetDescendants(" & .RecordID & ",0) AS Descendants " & vbCrLf
                    sReturn &= " INNER JOIN RMS_Records AS Records ON Records.ID = Descendants.RecordID "
                    ' Only descendants whose current status is Receipted get a put-away row.
                    sReturn &= " WHERE Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection)
                Else
                    sReturn &= " ) " & vbCrLf
                End If
            End With
        Catch err As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

#End Region


#Region " Populate RMS_Transactions for RMS_Transfers "

    ''' <summary>
    ''' Logs one row per transfer, using the transfer's new warehouse and location and 0 for the
    ''' signout user. A type above 100 selects child transfers by ParentTfrID; any other type
    ''' selects the one transfer by ID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Transfer_Transactions(ByVal iTransactionType As eRMS_TransactionType, ByVal sSQL_TransferID As String, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            sReturn &= " INSERT INTO RMS_Transactions " & vbCrLf
            sReturn &= "   ( RecordID " & vbCrLf
            sReturn &= "   , ReferenceID " & vbCrLf
            sReturn &= "   , TransactionDate " & vbCrLf
            sReturn &= "   , TransactionType " & vbCrLf
            sReturn &= "   , TransactionUserID " & vbCrLf
            sReturn &= "   , SignoutUserID " & vbCrLf
            sReturn &= "   , WarehouseID " & vbCrLf
            sReturn &= "   , LocationID ) " & vbCrLf
            sReturn &= " SELECT " & vbCrLf
            sReturn &= "     RMS_Transfers.RecordID " & vbCrLf
            sReturn &= "   , RMS_Transfers.ID AS ReferenceID " & vbCrLf
            sReturn &= "   , getdate() AS TransactionDate " & vbCrLf
            sReturn &= "   , " & iTransactionType & " AS TransactionType " & vbCrLf
            sReturn &= "   , " & typConnection.chlHandler.UserID & " AS TransactionUserID " & vbCrLf
            sReturn &= "   , 0 AS SignoutUserID " & vbCrLf
            sReturn &= "   , RMS_Transfers.NewWarehouseID AS WarehouseID " & vbCrLf
            sReturn &= "   , RMS_Transfers.NewLocationID AS LocationID " & vbCrLf
            sReturn &= " FROM  RMS_Transfers " & vbCrLf
            If iTransactionType > 100 Then
                sReturn &= " WHERE RMS_Transfers.ParentTfrID = " & sSQL_TransferID & vbCrLf
            Else
                sReturn &= " WHERE RMS_Transfers.ID = " & sSQL_TransferID & vbCrLf
            End If
        Catch err As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

#End Region


End Class
