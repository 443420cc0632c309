' Maps rows of the TMS_DefaultDebtor table to cls_TMS_DefaultDebtor objects and writes them back
' through the connector held in clsConnectionVars. Reads run from a search clause through
' GetSQL_TMS_DefaultDebtor and the connector's GetDataSet into Populate_TMS_DefaultDebtorList,
' which can also look up sender, receiver and debtor codes for each row. Writes build one SQL
' string per record and run it inside a transaction that is committed only when execution
' succeeds. SaveTMS_DefaultDebtor picks insert or update by first reading the record back by ID.
' Errors go to the connection's handler instead of being thrown, so callers get empty objects,
' empty lists or False.
Imports icsSync
Imports DBConnector

<cls_Sync.Table("TMS_DefaultDebtor", IsSync:=False, SyncType:="icsSync.cls_Sync")>
Public Class cls_TMS_DefaultDebtor
    Inherits cls_Sync
    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=False)> Public SenderID As Long
    <cls_Sync.Field(Sync:=False)> Public ReceiverID As Long
    <cls_Sync.Field(Sync:=False)> Public ReciprocalFlag As Integer
    <cls_Sync.Field(Sync:=False)> Public DebtorID As Long
    <cls_Sync.Field(Sync:=False)> Public EnteredDate As Date
    <cls_Sync.Field(Sync:=False)> Public EnteredByID As Integer
    <cls_Sync.Field(Sync:=False)> Public LastUpdated As Date
    <cls_Sync.Field(Sync:=False)> Public LastUserID As Integer
    ''' <summary>
    ''' Defaults to Yes, so a newly built record is active unless the caller or a loaded row sets it
    ''' otherwise; when written into SQL the enum is concatenated as its numeric value.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public Active As YesNoType = YesNoType.Yes

    'Codes
    Public _SenderCode As String
    ''' <summary>
    ''' The three code fields carry no field attribute and match no column in the SELECT; they stay
    ''' Nothing unless Populate_TMS_DefaultDebtorList runs with bGetCodes set.
    ''' </summary>
    Public _ReceiverCode As String
    Public _DebtorCode As String
End Class

''' <summary>
''' Holds only shared methods; each one takes the clsConnectionVars whose dbcConnector runs the SQL
''' and whose chlHandler reports errors.
''' </summary>
Public Class clsTMS_DefaultDebtor

    ''' <summary>
    ''' Converts the first table of the dataset into records, one per row in row order. The list is
    ''' always returned: empty when the dataset is empty or in error, and holding the rows read so
    ''' far if an exception stops the loop.
    ''' </summary>
    Public Shared Function Populate_TMS_DefaultDebtorList(dtsDataset As DataSet, bGetCodes As Boolean, typConnection As clsConnectionVars) As List(Of cls_TMS_DefaultDebtor)

        Dim typ_TMS_DefaultDebtorList As New List(Of cls_TMS_DefaultDebtor)
        Dim typ_TMS_DefaultDebtor As cls_TMS_DefaultDebtor
        Dim enumDataSetState As DBConnector.TrueFalseErrorType

        Try
            ' The check returns True, False or Error; only False (not empty) lets the loop run.
            enumDataSetState = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If enumDataSetState = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GoTo exit_Function
            End If

            ' True means the dataset is empty, which is not an error, so the empty list is
            ' returned without a report.
            If enumDataSetState <> DBConnector.TrueFalseErrorType.False Then
                GoTo exit_Function
            End If

            For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                typ_TMS_DefaultDebtor = New cls_TMS_DefaultDebtor

                typ_TMS_DefaultDebtor.ID = drwRow.Item("ID")
                typ_TMS_DefaultDebtor.SenderID = drwRow.Item("SenderID")
                typ_TMS_DefaultDebtor.ReceiverID = drwRow.Item("ReceiverID")
                typ_TMS_DefaultDebtor.ReciprocalFlag = drwRow.Item("ReciprocalFlag")
                typ_TMS_DefaultDebtor.DebtorID = drwRow.Item("DebtorID")

                ' Only the two date columns are tested for DBNull; a null date leaves the field at
                ' the Date default. The other columns are assigned directly and are expected to
                ' hold values.
                If Not IsDBNull(drwRow.Item("EnteredDate")) Then typ_TMS_DefaultDebtor.EnteredDate = drwRow.Item("EnteredDate")
                typ_TMS_DefaultDebtor.EnteredByID = drwRow.Item("EnteredByID")
                If Not IsDBNull(drwRow.Item("LastUpdated")) Then typ_TMS_DefaultDebtor.LastUpdated = drwRow.Item("LastUpdated")
                typ_TMS_DefaultDebtor.LastUserID = drwRow.Item("LastUserID")
                typ_TMS_DefaultDebtor.Active = drwRow.Item("Active")

                ' Each row then costs three extra lookups, for example 10 rows give 30 calls, so
                ' callers that only need IDs pass False.
                If bGetCodes Then
                    typ_TMS_DefaultDebtor._SenderCode = clsSenderReceiver.GetSenderReceiver(typ_TMS_DefaultDebtor.SenderID, typConnection).Code
                    typ_TMS_DefaultDebtor._ReceiverCode = clsSenderReceiver.GetSenderReceiver(typ_TMS_DefaultDebtor.ReceiverID, typConnection).Code
                    typ_TMS_DefaultDebtor._DebtorCode = clsDebtor.GetDebtor(typ_TMS_DefaultDebtor.DebtorID, typConnection, True, False).DebtorNo
                End If

                typ_TMS_DefaultDebtorList.Add(typ_TMS_DefaultDebtor)
                drwRow = Nothing
            Next

' Both GoTo statements land here at the end of the Try block, skipping the loop and falling
' through to the return.
exit_Function:
        Catch ex As Exception

            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typ_TMS_DefaultDebtorList

    End Function

    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_TMS_DefaultDebtor in its own transaction and returns
    ''' True only when both execution and commit succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_DefaultDebtor(typTMS_DefaultDebtor As cls_TMS_DefaultDebtor, typConnection As clsConnectionVars) As Boolean

        Dim strSQL As String
        Dim bIsSavedOK As Boolean = False

        Try
            Call typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_TMS_DefaultDebtor(typTMS_DefaultDebtor, typConnection)

            bIsSavedOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' Commit is attempted only after a successful execution, so a failed statement never
            ' commits; a failed commit also leaves bIsSavedOK False.
            If bIsSavedOK Then bIsSavedOK = typConnection.dbcConnector.CommitTransaction()

            ' Either failure rolls back and reports the connector's stored exception rather than a
            ' new one.
            If bIsSavedOK = False Then
                Call typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            ' An exception, for example while building the SQL, also rolls back the transaction
            ' opened above before reporting.
            Call typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bIsSavedOK

    End Function

    ''' <summary>
    ''' Same transaction pattern as UpdateTMS_DefaultDebtor, but with the INSERT statement.
    ''' </summary>
    Public Shared Function InsertTMS_DefaultDebtor(typTMS_DefaultDebtor As cls_TMS_DefaultDebtor, typConnection As clsConnectionVars) As Boolean

        Dim strSQL As String
        Dim bIsSavedOK As Boolean = False

        Try
            Call typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_TMS_DefaultDebtor(typTMS_DefaultDebtor, typConnection)

            bIsSavedOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bIsSavedOK Then bIsSavedOK = typConnection.dbcConnector.CommitTransaction()

            If bIsSavedOK = False Then
                Call typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it has been reported.
                Call typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception

            Call typConnection.dbcConnector.RollbackTransaction()

            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bIsSavedOK

    End Function

    ''' <summary>
    ''' Uses ID 0 from the lookup as "not found": GetTMS_DefaultDebtor returns a new object with ID
    ''' 0 when no row matches. A record with ID 0 or an ID with no row is inserted; ID 42 with an
    ''' existing row 42 is updated.
    ''' </summary>
    Public Shared Function SaveTMS_DefaultDebtor(typTMS_DefaultDebtor As cls_TMS_DefaultDebtor, typConnection As clsConnectionVars) As Boolean

        'Check state of object and gets the correct update method
        If GetTMS_DefaultDebtor(typTMS_DefaultDebtor.ID, False, typConnection).ID = 0 Then
            'does not exist so calls Insert
            Return InsertTMS_DefaultDebtor(typTMS_DefaultDebtor, typConnection)
        Else
            'must already exist so calls Update
            Return UpdateTMS_DefaultDebtor(typTMS_DefaultDebtor, typConnection)
        End If

    End Function

    Public Shared Function GetSQL_Insert_TMS_DefaultDebtor(ByVal typTMS_DefaultDebtor As cls_TMS_DefaultDebtor, typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typTMS_DefaultDebtor

                ' ID is left out of the column list, so the database supplies it.
                strSQL = " INSERT INTO [TMS_DefaultDebtor] "
                strSQL += " ( "
                strSQL += "  [SenderID] "
                strSQL += ", [ReceiverID] "
                strSQL += ", [ReciprocalFlag] "
                strSQL += ", [DebtorID] "
                strSQL += ", [EnteredDate] "
                strSQL += ", [EnteredByID] "
                strSQL += ", [LastUpdated] "
                strSQL += ", [LastUserID] "
                strSQL += ", [Active] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & .SenderID
                strSQL += ", " & .ReceiverID
                strSQL += ", " & .ReciprocalFlag
                strSQL += ", " & .DebtorID
                ' EnteredDate is taken from the object, formatted by the connector's Date2SQL.
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strSQL += ", " & .EnteredByID
                ' LastUpdated is set from the server clock, so the object's LastUpdated value is
                ' not written.
                strSQL += ", getdate() "
                strSQL += ", " & .LastUserID
                strSQL += ", " & .Active
                strSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the caller receives a statement that calls LogCriticalError with this
            ' method's name, so the transaction runs that in place of the insert.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Rewrites every column except ID from the object and matches the row by ID, so the object
    ''' should come from a read to keep EnteredDate and EnteredByID unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_DefaultDebtor(ByVal typTMS_DefaultDebtor As cls_TMS_DefaultDebtor, typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typTMS_DefaultDebtor
                strSQL = " UPDATE [TMS_DefaultDebtor] "
                strSQL += " SET "
                strSQL += " [SenderID] = " & .SenderID
                strSQL += ", [ReceiverID] = " & .ReceiverID
                strSQL += ", [ReciprocalFlag] = " & .ReciprocalFlag
                strSQL += ", [DebtorID] = " & .DebtorID
                strSQL += ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strSQL += ", [EnteredByID] = " & .EnteredByID
                ' As on insert, LastUpdated comes from the server clock, not from the object.
                strSQL += ", [LastUpdated] = getdate() "
                strSQL += ", [LastUserID] = " & .LastUserID
                strSQL += ", [Active] = " & .Active
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Only builds the statement; running it and any transaction are left to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_DefaultDebtor(typTMS_DefaultDebtor As cls_TMS_DefaultDebtor, typConnection As clsConnectionVars) As String

        Dim strSQL As String

        Try
            strSQL = " DELETE [TMS_DefaultDebtor] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typTMS_DefaultDebtor.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and a
    ''' keyword such as WHERE; the default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_DefaultDebtor(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        Dim strSQL As String

        Try

            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [SenderID] "
            strSQL += ", [ReceiverID] "
            strSQL += ", [ReciprocalFlag] "
            strSQL += ", [DebtorID] "
            strSQL += ", [EnteredDate] "
            strSQL += ", [EnteredByID] "
            strSQL += ", [LastUpdated] "
            strSQL += ", [LastUserID] "
            strSQL += ", [Active] "
            strSQL += " FROM [TMS_DefaultDebtor] "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Looks up one record by primary key, returning a new object with ID 0 when no row matches,
    ''' which SaveTMS_DefaultDebtor relies on.
    ''' </summary>
    Public Shared Function GetTMS_DefaultDebtor(lDefaultDebtorID As Long, bGetCodes As Boolean, typConnection As clsConnectionVars) As cls_TMS_DefaultDebtor

        Dim typ_TMS_DefaultDebtor As New cls_TMS_DefaultDebtor
        Try
            typ_TMS_DefaultDebtor = GetTMS_DefaultDebtor(" WHERE [ID] = " & lDefaultDebtorID, bGetCodes, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typ_TMS_DefaultDebtor

    End Function

    ''' <summary>
    ''' Runs the search clause and keeps only the first record in the dataset, even if several rows
    ''' match.
    ''' </summary>
    Public Shared Function GetTMS_DefaultDebtor(sSearchClause As String, bGetCodes As Boolean, typConnection As clsConnectionVars) As cls_TMS_DefaultDebtor

        Dim strSQL As String
        Dim typ_TMS_DefaultDebtorList As List(Of cls_TMS_DefaultDebtor)

        Try
            strSQL = GetSQL_TMS_DefaultDebtor(typConnection, sSearchClause)
            typ_TMS_DefaultDebtorList = Populate_TMS_DefaultDebtorList(typConnection.dbcConnector.GetDataSet(strSQL), bGetCodes, typConnection)
            If typ_TMS_DefaultDebtorList.Count > 0 Then
                Return typ_TMS_DefaultDebtorList(0)
            Else
                ' No match yields an empty object rather than Nothing, so callers can read .ID
                ' directly.
                Return New cls_TMS_DefaultDebtor
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Finds the default debtor for a sender and receiver pair, optionally also accepting a
    ''' reciprocal row stored the other way round.
    ''' </summary>
    Public Shared Function GetTMS_DefaultDebtorForSenderReceiver(lSenderID As Long, lReceiverID As Long, bReciprocal As Boolean, bGetCodes As Boolean, typConnection As clsConnectionVars) As cls_TMS_DefaultDebtor
        Dim typ_TMS_DefaultDebtor As New cls_TMS_DefaultDebtor
        Try
            ' With sender 5, receiver 9 and bReciprocal True the clause reads WHERE SenderID = 5
            ' AND ReceiverID = 9 OR (ReciprocalFlag = 1 AND SenderID = 9 AND ReceiverID = 5); AND
            ' binds before OR, so a direct 5 to 9 row or a flagged 9 to 5 row matches.
            Dim sSearchCondition As String = " WHERE [SenderID] = " & lSenderID
            sSearchCondition &= " AND [ReceiverID] = " & lReceiverID
            If bReciprocal Then
                sSearchCondition &= " OR ([ReciprocalFlag] = " & 1
                sSearchCondition &= " AND [SenderID] = " & lReceiverID
                sSearchCondition &= " AND [ReceiverID] = " & lSenderID & ")"
            End If

            typ_TMS_DefaultDebtor = GetTMS_DefaultDebtor(sSearchCondition, bGetCodes, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typ_TMS_DefaultDebtor

    End Function

    ''' <summary>
    ''' Returns every matching record; the list is empty when nothing matches or an error is
    ''' reported.
    ''' </summary>
    Public Shared Function GetTMS_DefaultDebtorList(ByVal sSearchClause As String, bGetCodes As Boolean, typConnection As clsConnectionVars) As List(Of cls_TMS_DefaultDebtor)

        Dim strSQL As String
        Dim typ_TMS_DefaultDebtorList As New List(Of cls_TMS_DefaultDebtor)
        Try
            strSQL = GetSQL_TMS_DefaultDebtor(typConnection, sSearchClause)
            typ_TMS_DefaultDebtorList = Populate_TMS_DefaultDebtorList(typConnection.dbcConnector.GetDataSet(strSQL), bGetCodes, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typ_TMS_DefaultDebtorList

    End Function

End Class
