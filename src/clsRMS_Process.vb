' Builds and runs the SQL batches that move warehouse records and their reservations through pick,
' putaway, sign-out and sign-in. Each process method begins a transaction on the connector in
' typConnection and appends SQL text from the GetSQL_ helpers here and in clsRMS_Transactions and
' clsRMS_PickPutaway. It then runs the whole string with one ExecTransaction, so the statements
' commit or roll back together. The helpers in this class only return text, and nothing reaches
' the database until a caller executes the batch. One cls_RMS_StatusUpdate carries every input,
' and its ProcessDescendants and PutawayDescendants flags decide whether a second, descendant pass
' is appended; errors go to chlHandler.Err_Handler and reach callers as a False result.
Imports System.Data.SqlTypes
Imports System.Reflection
Imports CentralHandlerLibrary

Imports DBConnector

''' <summary>
''' All members are Shared and keep no state between calls. The only thing the calls share is the
''' connector's transaction, which must be begun before ExecTransaction and ended by
''' CommitTransaction or RollbackTransaction.
''' </summary>
Public Class clsRMS_Process

    '============================================================================================================================
    '   To start with, this class will try to process a complete Pick/putaway or partial Pick/putaway ( one Destintation at a time)
    '============================================================================================================================

    Public Shared Function UpdateRMS_Records_Status(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As Boolean
        '------------------------------------------------------------------------------------------------------------------------------------
        '   This function will update the RMS_Records curStatusID for the parent RecordID and for all descendants of that record ONLY
        '   if the descendants are not already part of a reservation that is been processed ( will be processed further ) or are out 
        '   from the warehouse 
        '------------------------------------------------------------------------------------------------------------------------------------

        Dim bOK As Boolean = False
        ' strMsg is declared but never assigned or read in this method.
        Dim strMsg As String = ""

        Try

            ' One string collects every statement so the whole change runs as a single batch
            ' inside the transaction begun below.
            Dim strSQLCmd As String
            strSQLCmd = ""

            ' Begin a transaction to avoid inconsistant status for the children records'
            typConnection.dbcConnector.BeginTransaction()

            'Fill all Process Transactions for this reservation'
            With typStatusUpdate
                ' Statements in the batch run in the order they are appended. The transaction rows
                ' are therefore inserted before the RMS_Records updates below change CurStatusID
                ' and ReservationID. The True call adds rows for the descendants.
                strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_Process_Transactions(typStatusUpdate, False, typConnection)
                If .ProcessDescendants Then
                    strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_Process_Transactions(typStatusUpdate, True, typConnection)
                End If

                'Update the RMS records for the parent RecordID'
                strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, False, typConnection)

                'If the reservation Has descendants, then update all reservations descendants if they are already part of a reservation
                If .ProcessDescendants Then
                    ' With bDescendants True, the WHERE clause is chosen by PutawayDescendants and
                    ' by the transaction type, not by ProcessDescendants.
                    strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, True, typConnection)
                End If

                ' If the picking to signout, then update the ResStauts and the dates
                If .TransactionType = eRMS_TransactionType.Signout Or .TransactionType = eRMS_TransactionType.Signin Then
                    ' Reservation rows change only for Signout or Signin, and the type is compared
                    ' without the Mod 100 reduction. For pick and putaway types the reservation
                    ' StatusID is left as it is.
                    strSQLCmd &= GetSQL_Update_RMS_Reservations(typStatusUpdate, False, typConnection)
                    If .ProcessDescendants Then
                        ' The descendant variant matches reservations by ParentResID equal to this
                        ' ReservationID, so child reservations take the same ResStatusID as the
                        ' parent.
                        strSQLCmd &= GetSQL_Update_RMS_Reservations(typStatusUpdate, True, typConnection)
                    End If
                End If
            End With

            ' Parent and descendant changes are kept or dropped as one unit, because
            ' ExecTransaction runs the full batch and CommitTransaction runs only when it
            ' succeeds.
            bOK = typConnection.dbcConnector.ExecTransaction(strSQLCmd)
            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            ' Either a failed batch or a failed commit ends here. The rollback discards the
            ' partial batch, and the connector's last error is the one logged.
            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                ' The function result has not been assigned at this point, so leaving early
                ' returns the Boolean default, False.
                Exit Function
            End If

        Catch ex As Exception
            ' An exception is only logged, and control then falls through to return whatever bOK
            ' holds.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        UpdateRMS_Records_Status = bOK

    End Function

    ''' <summary>
    ''' Records a pick. It appends process transactions, a RMS_PickPutaway row for the parent and
    ''' the parent's status update, then the same for descendants when ProcessDescendants is set.
    ''' Unlike UpdateRMS_Records_Status, it never touches RMS_Reservations.
    ''' </summary>
    Public Shared Function Insert_PickRecords(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean = False
        ' strMsg, strResTransactions, strRecTransactions, strStatusUpdate and typResTransaction
        ' are declared but not used below.
        Dim strMsg As String = ""

        Try

            Dim strSQLCmd As String = ""
            Dim strResTransactions As String = ""
            Dim strRecTransactions As String = ""
            Dim strStatusUpdate As String = ""

            Dim typResTransaction As New cls_RMS_Transactions

            ' Begin a transaction to avoid inconsistant status for the children records'
            typConnection.dbcConnector.BeginTransaction()

            'Fill all Process Transactions for this reservation'
            With typStatusUpdate
                ' The transaction rows come first in the batch, ahead of the RMS_PickPutaway
                ' inserts and the status updates that follow.
                strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_Process_Transactions(typStatusUpdate, False, typConnection)
                If .ProcessDescendants Then
                    strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_Process_Transactions(typStatusUpdate, True, typConnection)
                End If
            End With

            'Insert records into the RMS_PickPutaway for the parent RecordID'
            strSQLCmd &= clsRMS_PickPutaway.GetSQL_Insert_RMS_PickPutaway(typStatusUpdate, typConnection)

            'Update the RMS records for the parent RecordID'
            strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, False, typConnection)

            'If the reservation Has descendants, then update all reservations descendants if they are already part of a reservation
            With typStatusUpdate
                If .ProcessDescendants Then
                    ' The descendant pick rows are appended before the descendant RMS_Records
                    ' update, so in the batch they run while those records still hold their
                    ' earlier CurStatusID and ReservationID.
                    strSQLCmd &= clsRMS_PickPutaway.GetSQL_Insert_Reservation_Descendants(typStatusUpdate, typConnection)
                    strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, True, typConnection)
                End If
            End With

            ' The same all-or-nothing execute, commit and rollback sequence is used as in
            ' UpdateRMS_Records_Status.
            bOK = typConnection.dbcConnector.ExecTransaction(strSQLCmd)
            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Insert_PickRecords = bOK
    End Function

    ''' <summary>
    ''' Records a putaway. The parent gets a RMS_PickPutaway row, a putaway transaction and its
    ''' status update, in that order. When PutawayDescendants is set, the same three steps are
    ''' repeated for its descendants.
    ''' </summary>
    Public Shared Function Insert_PutawayRecords(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean = False
        Dim strMsg As String = ""

        Try

            Dim strSQLCmd As String = ""
            Dim strResTransactions As String = ""
            Dim strRecTransactions As String = ""
            Dim strStatusUpdate As String = ""

            Dim typResTransaction As New cls_RMS_Transactions

            ' Begin a transaction to avoid inconsistant status for the children records'
            typConnection.dbcConnector.BeginTransaction()

            With typStatusUpdate
                'Insert records into the RMS_PickPutaway for the parent RecordID'
                strSQLCmd &= clsRMS_PickPutaway.GetSQL_Insert_RMS_PickPutaway(typStatusUpdate, typConnection)

                'Insert Transaction'
                strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_PutAway_Transactions(typStatusUpdate, typConnection)

                'Update the RMS records for the parent RecordID'
                strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, False, typConnection)

                If .PutawayDescendants Then
                    ' This permanently changes the caller's object, because cls_RMS_StatusUpdate
                    ' is a class. After the call, TransactionType is still raised by 100, and
                    ' reusing the object would raise it again. GetSQL_Update_RMS_Records reduces
                    ' the type Mod 100 before its putaway checks, so the raised value still sets
                    ' LocationID and clears ReservationID for a putaway type whose base value is
                    ' below 100.
                    .TransactionType += 100

                    'Insert records into the RMS_PickPutaway for the children RecordIDs'
                    strSQLCmd &= clsRMS_PickPutaway.GetSQL_Insert_Putaway_Descendants(typStatusUpdate, typConnection)

                    'Insert Transaction'
                    strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_PutAway_Transactions(typStatusUpdate, typConnection)

                    'Update the RMS records for the children RecordIDs'
                    strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, True, typConnection)
                End If

            End With

            ' The parent and descendant putaway statements commit or roll back together.
            bOK = typConnection.dbcConnector.ExecTransaction(strSQLCmd)
            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Insert_PutawayRecords = bOK
    End Function
    ''' <summary>
    ''' Status-only version of the putaway. It updates the parent record and inserts its putaway
    ''' transaction without writing RMS_PickPutaway rows. For the parent, the record update comes
    ''' before the transaction insert, the reverse of Insert_PutawayRecords.
    ''' </summary>
    Public Shared Function UpdateRMS_Records_StatusForPutAway(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As Boolean
        '------------------------------------------------------------------------------------------------------------------------------------
        '   This function will update the RMS_Records curStatusID for the parent RecordID and for all descendants of that record ONLY
        '   if the descendants are not already part of a reservation that is been processed ( will be processed further ) or are out 
        '   from the warehouse 
        '------------------------------------------------------------------------------------------------------------------------------------

        Dim bOK As Boolean = False

        Try

            Dim strSQLCmd As String = ""

            Dim typTransactions As New cls_RMS_Transactions

            ' Begin a transaction to avoid inconsistant status for the children records'
            typConnection.dbcConnector.BeginTransaction()

            With typStatusUpdate
                'Update the RMS records for the parent RecordID'
                strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, False, typConnection)
                strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_PutAway_Transactions(typStatusUpdate, typConnection)

                'If the reservation Has descendants, then update all reservations descendants if they are already part of a reservation
                If .PutawayDescendants Then
                    ' As in Insert_PutawayRecords, the caller's TransactionType stays raised by
                    ' 100 after this method returns.
                    .TransactionType += 100
                    ' For descendants, the transaction insert comes before the record update,
                    ' unlike the parent pass above.
                    strSQLCmd &= clsRMS_Transactions.GetSQL_Insert_PutAway_Transactions(typStatusUpdate, typConnection)
                    strSQLCmd &= GetSQL_Update_RMS_Records(typStatusUpdate, True, typConnection)
                End If
            End With

            bOK = typConnection.dbcConnector.ExecTransaction(strSQLCmd)
            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        UpdateRMS_Records_StatusForPutAway = bOK

    End Function

    ''' <summary>
    ''' Runs the GetSQL_CheckDescendantStatus query once. If DatasetIsEmpty reports True, it logs
    ''' through Err_Handler and returns False. Otherwise it returns True, which happens when the
    ''' query found at least one row with Invalid = 1. An exception also leaves the result False.
    ''' </summary>
    Public Shared Function CheckDescendantStatus(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As Boolean

        Dim strSQLCmd As String = ""
        CheckDescendantStatus = False
        Dim dsTemp As DataSet

        Try
            'Get the SQL to check Invalid statuses'
            strSQLCmd = GetSQL_CheckDescendantStatus(typStatusUpdate, typConnection)
            dsTemp = typConnection.dbcConnector.GetDataSet(strSQLCmd)

            ' The Boolean itself is the Select Case subject, so exactly one branch runs.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case True
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Exit Function
                Case False
                    CheckDescendantStatus = True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Returns an UPDATE of RMS_Records as text without running it. The SET list depends on
    ''' TransactionType, and the WHERE clause targets the parent record or, with bDescendants, its
    ''' descendants. For example, a Signout with RecStatusID 5, ParentResID 7 and RecordID 42 yields
    ''' SET CurStatusID = 5, LastUpdated, SignoutID, DueDate, ReservationID = 7 WHERE [ID] = 42.
    ''' </summary>
    Public Shared Function GetSQL_Update_RMS_Records(typStatusUpdate As cls_RMS_StatusUpdate, bDescendants As Boolean, typConnection As clsConnectionVars) As String

        Dim strSQLCmd As String = ""

        Try

            With typStatusUpdate
                'Update the record for the parent record and the child records if they are part of a reservation for this reservation
                strSQLCmd = " UPDATE [RMS_Records] " & vbNewLine
                strSQLCmd &= " SET "
                ' RecStatusID is written as a raw number, so it must already be a CurStatusID
                ' value from the status table, not an enum member.
                strSQLCmd &= "  [CurStatusID] = " & .RecStatusID & vbNewLine
                strSQLCmd &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(Now())
                ' Only sign-out types store SignoutID and DueDate. Other types leave both columns
                ' untouched, except sign-in, which clears SignoutID below.
                If .TransactionType = eRMS_TransactionType.Signout Or .TransactionType = eRMS_TransactionType.SignoutDescendant Then
                    strSQLCmd &= ", [SignoutID] = " & .SignoutID & vbNewLine
                    strSQLCmd &= ", [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate) & vbNewLine
                End If
                If .TransactionType = eRMS_TransactionType.Signin Or .TransactionType = eRMS_TransactionType.SigninDescendant Then
                    strSQLCmd &= ", [SignoutID] = 0 " & vbNewLine
                End If
                ' The putaway callers mark their descendants' pass by adding 100 to the type.
                Dim eType As eRMS_TransactionType = .TransactionType Mod 100
                ' LocationID is written only for the four putaway types. For a pick or sign-out, a
                ' LocationID on the input has no effect.
                If eType = eRMS_TransactionType.PutAway Or eType = eRMS_TransactionType.PutAwayProcess Or eType = eRMS_TransactionType.PutAwayDescendant Or eType = eRMS_TransactionType.PutAwayProcessDescendant Then
                    strSQLCmd &= ", [LocationID] = " & .LocationID & vbNewLine
                End If
                ' Sign-in and putaway detach the record from its reservation by setting
                ' ReservationID to 0. Every other type links it to ParentResID. For example, a
                ' Pick with ParentResID 7 stores 7.
                If .TransactionType = eRMS_TransactionType.Signin Or .TransactionType = eRMS_TransactionType.SigninDescendant Or eType = eRMS_TransactionType.PutAway Or eType = eRMS_TransactionType.PutAwayProcess Or eType = eRMS_TransactionType.PutAwayDescendant Or eType = eRMS_TransactionType.PutAwayProcessDescendant Then
                    strSQLCmd &= ", [ReservationID] = 0 " & vbNewLine
                Else
                    strSQLCmd &= ", [ReservationID] = " & .ParentResID & vbNewLine
                End If

                ' bDescendants switches the WHERE clause from the single parent ID to a set of
                ' descendant IDs. The SET list built above is the same in both cases.
                If bDescendants Then

                    'Get the descendants RecordIDs that are in the same reservation and their current status are not Picking or Picked and Update their ReservationID and Status'
                    If .PutawayDescendants Then
                        ' The putaway descendant set comes from clsRMS_Records and receives
                        ' IncludePickedForPutaway. It ignores ParentResID and WarehouseID.
                        strSQLCmd &= " WHERE [ID] IN ( " & vbNewLine
                        strSQLCmd &= clsRMS_Records.GetSQL_DescendantsForPutAway(.RecordID, False, .IncludePickedForPutaway, typConnection)
                        strSQLCmd &= "  ) " & vbNewLine

                    Else
                        ' A descendant is updated only if it appears in dbo.RMS_GetDescendants for
                        ' the parent record and also has a reservation row whose ParentResID
                        ' matches. A descendant with no such reservation row keeps its current
                        ' values.
                        strSQLCmd &= " WHERE [ID] IN " & vbNewLine
                        strSQLCmd &= "   ( SELECT RMS_Reservations.RecordID " & vbNewLine
                        strSQLCmd &= "     FROM RMS_Reservations " & vbNewLine
                        strSQLCmd &= "     INNER JOIN dbo.RMS_GetDescendants(" & .RecordID & ", 0) AS Descendants "
                        strSQLCmd &= "         ON Descendants.RecordID = RMS_Reservations.RecordID " & vbNewLine
                        strSQLCmd &= "     INNER JOIN RMS_Records ON RMS_Records.ID = RMS_Reservations.RecordID " & vbNewLine
                        strSQLCmd &= "     WHERE ParentResID = " & .ParentResID
                        ' The type is compared unreduced here. A type raised by 100, or any type
                        ' not listed, adds no status filter, so every reserved descendant of the
                        ' parent reservation is updated.
                        Select Case .TransactionType
                            Case eRMS_TransactionType.Pick, eRMS_TransactionType.PickProcess
                                ' For a pick, a descendant must be in the same warehouse and be
                                ' InStorage or Receipted. A descendant that is already Picked or
                                ' SignedOut is left out, so its status is not overwritten.
                                strSQLCmd &= "     AND RMS_Records.WarehouseID = " & .WarehouseID
                                strSQLCmd &= "     AND ( RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
                                strSQLCmd &= "        OR RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection)
                                strSQLCmd &= "         ) "
                            Case eRMS_TransactionType.Signin
                                ' Sign-in only returns descendants currently SignedOut, and
                                ' sign-out only takes descendants currently Picked.
                                strSQLCmd &= "     AND   RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.SignedOut, typConnection)
                            Case eRMS_TransactionType.Signout
                                strSQLCmd &= "     AND   RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection)
                        End Select
                        strSQLCmd &= "  ) " & vbNewLine
                    End If
                Else
                    'Update only the parent RecordID'
                    strSQLCmd &= " WHERE [ID] = " & .RecordID & vbNewLine
                End If
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError instead of the update.
            ' Callers append it to their batch unchanged; LogCriticalError raises an error, so
            ' the batch fails and the caller rolls it back and returns False.
            strSQLCmd = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetSQL_Update_RMS_Records = strSQLCmd

    End Function

    ''' <summary>
    ''' Returns an UPDATE that sets RMS_Reservations.StatusID to ResStatusID. It is keyed on
    ''' ReservationID, not on ParentResID as the records update is, so callers must fill both
    ''' fields.
    ''' </summary>
    Public Shared Function GetSQL_Update_RMS_Reservations(typStatusUpdate As cls_RMS_StatusUpdate, bDescendants As Boolean, typConnection As clsConnectionVars) As String

        Dim strSQLCmd As String = ""

        Try

            With typStatusUpdate
                'Update the reservation and set the status to the reservation Status'
                strSQLCmd = " UPDATE [RMS_Reservations] "
                strSQLCmd &= " SET "
                strSQLCmd &= "  [StatusID] = " & .ResStatusID
                strSQLCmd &= " WHERE "
                ' For example, with ReservationID 7 the parent form ends in WHERE [ID] = 7 and the
                ' descendant form ends in WHERE [ParentResID] = 7.
                If bDescendants Then
                    strSQLCmd &= " [ParentResID] = "
                Else
                    strSQLCmd &= " [ID] = "
                End If
                strSQLCmd &= .ReservationID
            End With
        Catch ex As Exception
            strSQLCmd = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetSQL_Update_RMS_Reservations = strSQLCmd

    End Function

    ''' <summary>
    ''' Returns a query that selects at most one reserved record under ParentResID whose computed
    ''' Invalid flag is 1. CheckDescendantStatus uses it to test whether any such row exists.
    ''' </summary>
    Public Shared Function GetSQL_CheckDescendantStatus(typStatusUpdate As cls_RMS_StatusUpdate, typConnection As clsConnectionVars) As String

        Dim strSQLCmd As String = ""

        Try

            With typStatusUpdate
                ' TOP 1 is enough, because the caller only tests whether the dataset is empty.
                strSQLCmd &= " SELECT TOP 1 "
                strSQLCmd &= "   RecordID " & vbNewLine
                strSQLCmd &= " FROM ( " & vbNewLine
                strSQLCmd &= "     SELECT " & vbNewLine
                strSQLCmd &= "         RMS_Records.ID AS RecordID " & vbNewLine
                strSQLCmd &= "       , RMS_Records.WarehouseID " & vbNewLine
                strSQLCmd &= "       , RMS_Records.CurStatusID " & vbNewLine
                strSQLCmd &= "       , RMS_Records.ReservationID " & vbNewLine
                strSQLCmd &= "       , CASE " & vbNewLine
                ' A CASE returns its first matching WHEN, so a record in another warehouse counts
                ' as invalid whatever its status.
                strSQLCmd &= "           WHEN RMS_Records.WarehouseID <> " & .WarehouseID & " THEN " & vbNewLine
                strSQLCmd &= "             1 " & vbNewLine
                ' When the new record status is Picking or Picked, Receipted and InStorage
                ' descendants are accepted as well. For any other target status, only a Picked
                ' record already reserved under ParentResID is valid. For example, an InStorage
                ' descendant in the same warehouse scores 0 for a pick but 1 for a sign-in.
                If .RecStatusID = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picking, typConnection) Or .RecStatusID = clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection) Then
                    strSQLCmd &= "           WHEN RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection) & " THEN " & vbNewLine
                    strSQLCmd &= "             0 " & vbNewLine
                    strSQLCmd &= "           WHEN RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection) & " THEN " & vbNewLine
                    strSQLCmd &= "             0 " & vbNewLine
                    strSQLCmd &= "           WHEN RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection) & vbNewLine
                    strSQLCmd &= "             AND RMS_Records.ReservationID = " & .ParentResID & " THEN " & vbNewLine
                    strSQLCmd &= "             0 "
                End If
                ' This WHEN is appended for every target status, so a Picked record reserved under
                ' ParentResID is always valid.
                strSQLCmd &= "           WHEN RMS_Records.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection) & vbNewLine
                strSQLCmd &= "             AND RMS_Records.ReservationID = " & .ParentResID & " THEN " & vbNewLine
                strSQLCmd &= "             0 " & vbNewLine
                strSQLCmd &= "           ELSE " & vbNewLine
                strSQLCmd &= "             1 " & vbNewLine
                strSQLCmd &= "         END AS Invalid " & vbNewLine
                strSQLCmd &= "     FROM RMS_Records" & vbNewLine
                strSQLCmd &= "     INNER JOIN RMS_Reservations ON RMS_Reservations.RecordID = RMS_Records.ID" & vbNewLine
                ' Only records that have a reservation row whose ParentResID matches are scored.
                ' Records outside the reservation are never checked.
                strSQLCmd &= "     WHERE RMS_Reservations.ParentResID = " & .ParentResID & vbNewLine
                strSQLCmd &= " ) AS InvalidReservations " & vbNewLine
                strSQLCmd &= " WHERE Invalid = 1 " & vbNewLine
            End With
        Catch ex As Exception
            strSQLCmd = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetSQL_CheckDescendantStatus = strSQLCmd

    End Function

    ''' <summary>
    ''' Returns an UPDATE that cancels the child reservations of lReservationID whose record is not
    ''' in an acceptable state. Acceptable means Receipted, InStorage, or Picked or Picking while
    ''' reserved to this same reservation.
    ''' </summary>
    Public Shared Function GetSQL_Cancel_Invalid_Reservations(lReservationID As Long, typConnection As clsConnectionVars) As String

        Dim strSQLCmd As String = ""

        Try

            strSQLCmd &= " UPDATE [RMS_Reservations] "
            strSQLCmd &= " SET "
            strSQLCmd &= "   [StatusID] = " & clsRMS_ReservationStatusVar.GetStatusID(eRMS_ReservationStatus.Cancelled, typConnection)
            ' Setting ParentResID to 0 detaches the cancelled rows. The WHERE ParentResID filter
            ' in GetSQL_Cancelled_Reservation_Transactions would then no longer match them, so
            ' that insert must run before this update in a batch.
            strSQLCmd &= " , ParentResID = 0 "
            strSQLCmd &= " FROM [RMS_Reservations] "
            ' With the LEFT JOIN, a reservation whose record row is missing has a NULL
            ' CurStatusID. The NOT test then yields NULL rather than true, so that reservation is
            ' not cancelled.
            strSQLCmd &= " LEFT JOIN RMS_Records ON RMS_Records.ID = RMS_Reservations.RecordID " & vbNewLine
            strSQLCmd &= " WHERE ParentResID =  " & lReservationID & vbNewLine
            strSQLCmd &= " AND   RecordID IN " & vbNewLine
            strSQLCmd &= "   ( SELECT RecordID " & vbNewLine
            strSQLCmd &= "     FROM RMS_Reservations " & vbNewLine
            strSQLCmd &= "     WHERE ParentResID = " & lReservationID
            strSQLCmd &= "   )" & vbNewLine
            ' The NOT clause is the complement of the valid states accepted by
            ' GetSQL_CheckDescendantStatus for a Picking or Picked target, with Picking also
            ' accepted here.
            strSQLCmd &= " AND NOT ( " & vbNewLine
            strSQLCmd &= "          CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection) & vbNewLine
            strSQLCmd &= "     OR   CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection) & vbNewLine
            strSQLCmd &= "     OR ( CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection) & vbNewLine
            strSQLCmd &= "          AND ReservationID = " & lReservationID & ")" & vbNewLine
            strSQLCmd &= "     OR ( CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picking, typConnection) & vbNewLine
            strSQLCmd &= "          AND ReservationID = " & lReservationID & ")" & vbNewLine
            strSQLCmd &= "        ) " & vbNewLine

        Catch ex As Exception
            strSQLCmd = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetSQL_Cancel_Invalid_Reservations = strSQLCmd
    End Function

    ''' <summary>
    ''' Returns an INSERT that writes one RMS_Transactions row per child reservation of
    ''' lReservationID. It selects exactly the rows GetSQL_Cancel_Invalid_Reservations cancels, so
    ''' it must run before that update clears their ParentResID.
    ''' </summary>
    Public Shared Function GetSQL_Cancelled_Reservation_Transactions(lReservationID As Long, typConnection As clsConnectionVars) As String

        Dim strSQLCmd As String = ""

        Try
            strSQLCmd &= " INSERT INTO RMS_Transactions " & vbNewLine
            strSQLCmd &= "   ( RecordID " & vbNewLine
            strSQLCmd &= "   , ReferenceID " & vbNewLine
            strSQLCmd &= "   , TransactionDate " & vbNewLine
            strSQLCmd &= "   , TransactionType " & vbNewLine
            strSQLCmd &= "   , TransactionUserID " & vbNewLine
            strSQLCmd &= "   , SignoutUserID " & vbNewLine
            strSQLCmd &= "   , LocationID ) " & vbNewLine
            strSQLCmd &= " SELECT " & vbNewLine
            strSQLCmd &= "     RMS_Reservations.RecordID " & vbNewLine
            strSQLCmd &= "   , RMS_Reservations.ID AS ReferenceID " & vbNewLine
            strSQLCmd &= "   , getdate() AS TransactionDate " & vbNewLine
            ' Every row gets the same fixed TransactionType value, 105, rather than a value from
            ' the input.
            strSQLCmd &= "   , " & 105 & " AS TransactionType " & vbNewLine
            strSQLCmd &= "   , RMS_Reservations.UserID AS TransactionUserID " & vbNewLine
            ' The reservation's UserID becomes the transaction user and ReservedByID becomes the
            ' sign-out user. LocationID is fixed at 0.
            strSQLCmd &= "   , RMS_Reservations.ReservedByID AS SignoutUserID " & vbNewLine
            strSQLCmd &= "   , 0 AS LocationID " & vbNewLine
            strSQLCmd &= " FROM  RMS_Reservations " & vbNewLine
            strSQLCmd &= " LEFT JOIN RMS_Records ON RMS_Records.ID = RMS_Reservations.RecordID " & vbNewLine
            ' This WHERE clause matches GetSQL_Cancel_Invalid_Reservations line for line, and the
            ' two filters must stay identical or the logged rows and the cancelled rows will
            ' differ.
            strSQLCmd &= " WHERE ParentResID =  " & lReservationID & vbNewLine
            strSQLCmd &= " AND   RecordID IN " & vbNewLine
            strSQLCmd &= "   ( SELECT RecordID " & vbNewLine
            strSQLCmd &= "     FROM RMS_Reservations " & vbNewLine
            strSQLCmd &= "     WHERE ParentResID = " & lReservationID
            strSQLCmd &= "   )" & vbNewLine
            strSQLCmd &= " AND NOT ( " & vbNewLine
            strSQLCmd &= "          CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection) & vbNewLine
            strSQLCmd &= "     OR   CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection) & vbNewLine
            strSQLCmd &= "     OR ( CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picked, typConnection) & vbNewLine
            strSQLCmd &= "          AND ReservationID = " & lReservationID & ")" & vbNewLine
            strSQLCmd &= "     OR ( CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Picking, typConnection) & vbNewLine
            strSQLCmd &= "          AND ReservationID = " & lReservationID & ")" & vbNewLine
            strSQLCmd &= "         ) " & vbNewLine

        Catch ex As Exception
            strSQLCmd = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetSQL_Cancelled_Reservation_Transactions = strSQLCmd
    End Function

End Class

#Region "Data Structure"

''' <summary>
''' Public fields only, with no logic or checks.
''' </summary>
Public Class cls_RMS_ProcessList
    Public iProcessMode As eRMS_ProcessMode
    Public lWarehouseID As Long
    Public bFromDate As Boolean
    Public bToDate As Boolean
    Public dteFromDate As Date
    Public dteToDate As Date
    Public lCurStatusID As Long
    Public lResStatusID As Long

End Class

''' <summary>
''' Carries all inputs for one status change. Its fields are read directly by the GetSQL_ builders
''' and pasted as numbers into SQL.
''' </summary>
Public Class cls_RMS_StatusUpdate
    Public ProcessMode As eRMS_ProcessMode
    ''' <summary>
    ''' The parent record. The parent-only WHERE clause uses it, and so does the descendant lookup
    ''' in RMS_GetDescendants and GetSQL_DescendantsForPutAway.
    ''' </summary>
    Public RecordID As Long
    ''' <summary>
    ''' Keys the RMS_Reservations update. Its descendant form matches rows whose ParentResID equals
    ''' this value.
    ''' </summary>
    Public ReservationID As Long
    ''' <summary>
    ''' Written into RMS_Records.ReservationID for non-putaway, non-sign-in types. It also limits
    ''' which descendants are updated or checked.
    ''' </summary>
    Public ParentResID As Long
    Public LocationID As Long
    Public WarehouseID As Long
    Public SignoutID As Long
    Public DueDate As Date
    ''' <summary>
    ''' Becomes RMS_Records.CurStatusID. GetSQL_CheckDescendantStatus also compares it with the
    ''' Picking and Picked IDs to choose its rules.
    ''' </summary>
    Public RecStatusID As Long
    Public ResStatusID As Long
    ''' <summary>
    ''' The putaway methods raise this field by 100 for the descendant pass and leave it raised on
    ''' return.
    ''' </summary>
    Public TransactionType As eRMS_TransactionType
    ''' <summary>
    ''' Adds the descendant pass to the pick and status methods.
    ''' </summary>
    Public ProcessDescendants As Boolean
    ''' <summary>
    ''' Adds the descendant pass to the putaway methods, and makes every descendant update use
    ''' GetSQL_DescendantsForPutAway.
    ''' </summary>
    Public PutawayDescendants As Boolean
    Public IncludePickedForPutaway As Boolean
    Public PrevRecStatusID As Long
    Public PickPutawayType As eRMS_PickPutawayType

End Class

#End Region
