' Builds and runs SQL against the TriggerQueue table and its per-type tracking tables, and turns
' the result rows into cls_TriggerQueue objects. Reads build a SELECT with GetSQL_TriggerQueue,
' fetch it through the connector's GetDataSet, and map each DataRow in Populate_TriggerQueue;
' single-row writes build a statement with a GetSQL_ method and run it inside a transaction. A
' second group of methods works on queue rows that have no matching row yet in
' TriggerQueue_ManifestLine: it counts them, stamps them with a consolidation GUID, rolls the
' stamped rows up per consignment, and records which action has handled each row. Every method
' catches its own exceptions and passes them to the Err_Handler of the supplied clsConnectionVars,
' so callers get a default, partial or substitute result instead of an exception.
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Holds only Shared members; all database access and error reporting goes through the
''' clsConnectionVars argument, so the class keeps no state between calls.
''' </summary>
Public Class clsTriggerQueue

    ''' <summary>
    ''' Maps one row of a result set, by default the first, to a cls_TriggerQueue by handing that
    ''' DataRow to the DataRow overload. When the set is empty, or DatasetIsEmpty reports an error,
    ''' the new default object from the line below is returned unchanged. An iRow past the last row
    ''' raises an exception, which is caught and reported, and the default object is returned.
    ''' </summary>
    Public Shared Function Populate_TriggerQueue(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TriggerQueue
        Dim typData As New cls_TriggerQueue

        Try
            'Fills one row of the collection
            ' if we pass in the optional vairable then it will fill that row in the collection, or row 0 as default
            With dtsDataset
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                    Case TrueFalseErrorType.True 'back from function without error but no data

                    Case TrueFalseErrorType.False
                        ' Calls the DataRow overload; overload resolution picks it because the
                        ' argument is a DataRow, not a DataSet.
                        typData = Populate_TriggerQueue(.Tables(0).Rows(iRow), typConnection)

                    Case TrueFalseErrorType.Error 'error in function
                        ' On the Error branch no exception was thrown here, so the connector's
                        ' stored exception is what gets reported.
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)

                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        Finally
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Copies each column into the matching property. The row must carry every column named below,
    ''' which GetSQL_TriggerQueue's column list supplies.
    ''' </summary>
    Public Shared Function Populate_TriggerQueue(ByVal drDataRow As DataRow,
                                                          typConnection As clsConnectionVars) As cls_TriggerQueue
        Dim typData As New cls_TriggerQueue

        Try

            With drDataRow
                ' A missing column or a DBNull in any column except LogDateTime throws here or
                ' below; the catch reports it and the object is returned with only the fields set
                ' before the failure.
                typData.ID = .Item("ID")
                typData.ReferenceTypeEnum = .Item("ReferenceTypeEnum")
                typData.ReferenceID = .Item("ReferenceID")
                typData.FieldName = .Item("FieldName")
                typData.OldValue = .Item("OldValue")
                typData.NewValue = .Item("NewValue")
                typData.NumField1 = .Item("NumField1")
                typData.NumField2 = .Item("NumField2")
                typData.NumField3 = .Item("NumField3")
                ' LogDateTime is the one column checked for DBNull, so a null log time leaves the
                ' property at its default instead of raising.
                If Not IsDBNull(.Item("LogDateTime")) Then
                    typData.LogDateTime = .Item("LogDateTime")
                End If
                typData.UserID = .Item("UserID")

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typData

    End Function

    ''' <summary>
    ''' Writes every field of the object back to the row whose ID matches, as a single statement
    ''' inside its own transaction.
    ''' </summary>
    Public Shared Function UpdateTriggerQueue(ByVal typTriggerQueue As cls_TriggerQueue, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""

            ' The transaction is opened before the SQL is built, so the rollbacks below apply
            ' whichever later step fails.
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_TriggerQueue(typTriggerQueue, typConnection)

            ' blnResult is reused to chain the steps: it becomes True only if the statement runs
            ' and the commit also succeeds; any False leads to the rollback and error report
            ' below.
            blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If blnResult = True Then
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If
            If blnResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If

        Catch ex As Exception
            ' An exception after BeginTransaction leaves the transaction open, so it is rolled
            ' back here before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        Finally
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Same transaction pattern as UpdateTriggerQueue, but with the INSERT text; ID is left out so
    ''' the database assigns it.
    ''' </summary>
    Public Shared Function InsertTriggerQueue(ByVal typTriggerQueue As cls_TriggerQueue, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_TriggerQueue(typTriggerQueue, typConnection)

            blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If blnResult = True Then
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If
            If blnResult = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                ' After reporting, the connector's stored exception is cleared so a later call
                ' that checks GetErrorException does not pick up this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        Finally
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text. Numeric fields are concatenated as they are, string fields go
    ''' through Str2SQL and LogDateTime through Date2SQL. The VALUES list follows the same order as
    ''' the column list, so a new column must be added at the same position in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TriggerQueue(ByVal typTriggerQueue As cls_TriggerQueue, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTriggerQueue

                strSQL = " INSERT INTO [TriggerQueue] "
                strSQL &= " ( "
                strSQL &= "  [ReferenceTypeEnum] "
                strSQL &= ", [ReferenceID] "
                strSQL &= ", [FieldName] "
                strSQL &= ", [OldValue] "
                strSQL &= ", [NewValue] "
                strSQL &= ", [NumField1] "
                strSQL &= ", [NumField2] "
                strSQL &= ", [NumField3] "
                strSQL &= ", [LogDateTime] "
                strSQL &= ", [UserID] "
                strSQL &= " ) "

                strSQL &= " VALUES "
                strSQL &= " ( "

                strSQL &= "  " & .ReferenceTypeEnum
                strSQL &= ", " & .ReferenceID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FieldName)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OldValue)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.NewValue)
                strSQL &= ", " & .NumField1
                strSQL &= ", " & .NumField2
                strSQL &= ", " & .NumField3
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LogDateTime)
                strSQL &= ", " & .UserID

                strSQL &= " ) "

            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that calls the LogCriticalError procedure
            ' with this method's name, for example EXEC LogCriticalError
            ' 'GetSQL_Insert_TriggerQueue'. Insert and Update would then run that call in place of
            ' the write.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets all columns except ID, keyed on the object's ID; an ID that
    ''' matches no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_TriggerQueue(ByVal typTriggerQueue As cls_TriggerQueue, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTriggerQueue

                strSQL = " UPDATE [TriggerQueue] "
                strSQL &= " SET "

                strSQL &= "  [ReferenceTypeEnum] = " & .ReferenceTypeEnum
                strSQL &= ", [ReferenceID] = " & .ReferenceID
                strSQL &= ", [FieldName] = " & typConnection.dbcConnector.Str2SQL(.FieldName)
                strSQL &= ", [OldValue] = " & typConnection.dbcConnector.Str2SQL(.OldValue)
                strSQL &= ", [NewValue] = " & typConnection.dbcConnector.Str2SQL(.NewValue)
                strSQL &= ", [NumField1] = " & .NumField1
                strSQL &= ", [NumField2] = " & .NumField2
                strSQL &= ", [NumField3] = " & .NumField3
                strSQL &= ", [LogDateTime] = " & typConnection.dbcConnector.Date2SQL(.LogDateTime)
                strSQL &= ", [UserID] = " & .UserID

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' The ID is appended with no quoting, so an ID of 42 gives the clause WHERE [ID] =
                ' 42.
                strSQL &= .ID

            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row whose ID matches the object's ID; no other field of the
    ''' object is used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TriggerQueue(ByVal typTriggerQueue As cls_TriggerQueue, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [TriggerQueue] "
            strSQL &= " WHERE "

            strSQL &= " [ID] = " & typTriggerQueue.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the base SELECT for TriggerQueue. sExtraSelect is appended straight after the UserID
    ''' column, so it has to begin with a comma, for example ", 1 AS Flag". sCondition is appended
    ''' after FROM TriggerQueue and must bring its own keyword, as in " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_TriggerQueue(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal sExtraSelect As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  TriggerQueue.ID "
            strSQL &= ", TriggerQueue.ReferenceTypeEnum "
            strSQL &= ", TriggerQueue.ReferenceID "
            strSQL &= ", TriggerQueue.FieldName "
            strSQL &= ", TriggerQueue.OldValue "
            strSQL &= ", TriggerQueue.NewValue "
            strSQL &= ", TriggerQueue.NumField1 "
            strSQL &= ", TriggerQueue.NumField2 "
            strSQL &= ", TriggerQueue.NumField3 "
            strSQL &= ", TriggerQueue.LogDateTime "
            strSQL &= ", TriggerQueue.UserID "
            strSQL &= sExtraSelect
            strSQL &= " FROM TriggerQueue "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Looks up one queue row by primary key by building " WHERE [ID] = n" and passing it to the
    ''' String overload; when no row has that ID, a default object comes back.
    ''' </summary>
    Public Shared Function GetTriggerQueue(ByVal lTriggerQueueID As Long, ByVal typConnection As clsConnectionVars) As cls_TriggerQueue
        Dim typData As New cls_TriggerQueue

        Try
            typData = GetTriggerQueue(" WHERE [ID] = " & lTriggerQueueID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Runs the base SELECT with sSearchClause appended, then keeps only the first row through the
    ''' DataSet overload of Populate_TriggerQueue; any further rows that match are ignored.
    ''' </summary>
    Public Shared Function GetTriggerQueue(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TriggerQueue
        Dim typTriggerQueue As New cls_TriggerQueue
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TriggerQueue(typConnection, sSearchClause)
            typTriggerQueue = Populate_TriggerQueue(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typTriggerQueue
    End Function

    ''' <summary>
    ''' Returns every matching row, mapped in the order the database returns them. If the query or a
    ''' row fails, the list holds the rows added before the failure.
    ''' </summary>
    Public Shared Function GetTriggerQueueList(ByVal sCondition As String, ByVal sExtraSelect As String, ByVal typConnection As clsConnectionVars) As List(Of cls_TriggerQueue)
        Dim trcCollection As New List(Of cls_TriggerQueue)

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TriggerQueue(typConnection, sCondition, sExtraSelect)

            Dim dtsDataSource As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Reading Tables(0) throws if GetDataSet gives back no tables; the catch then leaves
            ' the list empty.
            For Each drDataRow As DataRow In dtsDataSource.Tables(0).Rows
                trcCollection.Add(Populate_TriggerQueue(drDataRow, typConnection))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return trcCollection
    End Function

    ''' <summary>
    ''' This method takes iMinInterval before eManifestType, but GetSQL_TriggerQueueCount takes them
    ''' the other way round; the call below passes them in the builder's order. The result stays 0
    ''' when the set is empty or anything fails.
    ''' </summary>
    Public Shared Function GetTriggerQueueCount(ByVal typConnection As clsConnectionVars, ByVal eReferenceTypeEnum As e_TriggerReferenceType, ByVal lTrackingStatusID As Long, ByVal iMinInterval As Integer, ByVal eManifestType As e_ManifestType, Optional ByVal sCondition As String = "", Optional ByVal sExtraSelect As String = "") As Integer
        Dim iResult As Integer
        Try
            Dim sSQL As String = GetSQL_TriggerQueueCount(typConnection, eReferenceTypeEnum, lTrackingStatusID, eManifestType, iMinInterval, sCondition, sExtraSelect)

            Dim dtsResult As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If (typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = TrueFalseErrorType.False) Then
                ' The count is read as text and passed to gcmlFunction.GetValue with 0 as its
                ' second argument.
                iResult = gcmlFunction.GetValue(CStr(dtsResult.Tables(0).Rows(0).Item("TriggerQueueCount")), 0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Counts queue rows that are ready for consolidation: rows of the given reference type whose
    ''' NewValue equals lTrackingStatusID, that have no row yet in the per-type tracking table,
    ''' whose referenced line has the given ManifestType, and that were logged more than
    ''' iMinInterval minutes ago. The filters match GetSQL_InsertTriggerQueue_ManifestLine, so with
    ''' the same arguments this counts the rows that method would stamp.
    ''' </summary>
    Public Shared Function GetSQL_TriggerQueueCount(ByVal typConnection As clsConnectionVars, ByVal eReferenceTypeEnum As e_TriggerReferenceType, ByVal lTrackingStatusID As Long,
                                                    ByVal eManifestType As e_ManifestType, ByVal iMinInterval As Integer, Optional ByVal sCondition As String = "",
                                                    Optional ByVal sExtraSelect As String = "") As String
        Dim sSQL As New Text.StringBuilder

        Try
            Dim sTriggerQueueTable As String = ""
            Dim sReferenceTable As String = ""

            'Get appropriate table & field missing already processed for action
            If eReferenceTypeEnum = e_TriggerReferenceType.ManifestLine Then
                sTriggerQueueTable = "TriggerQueue_ManifestLine"
                sReferenceTable = "TMS_ManifestLine"
            End If

            'Declare relevant param values
            sSQL.AppendLine(" DECLARE @ReferenceTypeEnum AS INT = " & Val(eReferenceTypeEnum))
            sSQL.AppendLine(" DECLARE @NewStatusID AS BIGINT = " & lTrackingStatusID)
            ' With iMinInterval = 5 this emits DATEADD(MINUTE, -5, GETDATE()). Only rows logged
            ' more than five minutes ago are counted, which leaves recent rows out of the batch.
            sSQL.AppendLine(" DECLARE @DateTimeMinuteAgo As DATETIME = DATEADD(MINUTE, -" & iMinInterval & ", GETDATE())")
            sSQL.AppendLine(" DECLARE @ManifestTypeEnum AS INT = " & Val(eManifestType))

            sSQL.AppendLine(" SELECT ") 'Start retrieval
            sSQL.AppendLine(" COUNT(TriggerQueue.ID) AS TriggerQueueCount ") 'Unique identifier

            ' sExtraSelect lands after the COUNT column, so it needs a leading comma; any extra
            ' non-aggregate column would also need a GROUP BY.
            sSQL.AppendLine(sExtraSelect) 'Inject any extra selections required
            sSQL.AppendLine(" FROM TriggerQueue ") 'Start at TriggerQueue level
            ' The LEFT JOIN together with TQ_T.ID IS NULL below keeps only queue rows that have no
            ' tracking row at all.
            sSQL.AppendLine(" LEFT JOIN " & sTriggerQueueTable & " AS TQ_T ON (TQ_T.TriggerQueueID = TriggerQueue.ID) ") 'Get a list of the TQ items that have NOT been processed
            sSQL.AppendLine(" INNER JOIN " & sReferenceTable & " AS B_T ON (B_T.ID = TriggerQueue.ReferenceID) AND (B_T.ManifestType = @ManifestTypeEnum) ") 'Join to the assoc. table specified by the enum and restrict Manifest type
            sSQL.AppendLine(" WHERE ")  'Main parameters are
            sSQL.AppendLine("     (TriggerQueue.ReferenceTypeEnum = @ReferenceTypeEnum) ")
            sSQL.AppendLine(" AND (TriggerQueue.NewValue = @NewStatusID) ")
            sSQL.AppendLine(" AND (TQ_T.ID IS NULL) ")
            sSQL.AppendLine(" AND (TriggerQueue.LogDateTime < @DateTimeMinuteAgo) ")

            'Inject any extra Where parameters required
            sSQL.AppendLine(sCondition)

        Catch ex As Exception
            sSQL.Append("EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL.ToString
    End Function

    Public Shared Function GetSQL_InsertTriggerQueue_ManifestLine(ByVal typConnection As clsConnectionVars, ByVal sGUID As String, ByVal eReferenceTypeEnum As e_TriggerReferenceType, ByVal lTrackingStatusID As Long, ByVal eManifestType As e_ManifestType, ByVal iMinInterval As Integer) As String
        Dim sSQL As New Text.StringBuilder

        Try
            'Declare relevant params
            sSQL.AppendLine(" DECLARE @GUID AS VARCHAR(200) = " & typConnection.dbcConnector.Str2SQL(sGUID))
            sSQL.AppendLine(" DECLARE @ReferenceTypeEnum AS INT = " & Val(eReferenceTypeEnum))
            sSQL.AppendLine(" DECLARE @NewStatusID AS INT = " & lTrackingStatusID)
            sSQL.AppendLine(" DECLARE @DateTimeMinuteAgo As DATETIME = DATEADD(MINUTE, -" & iMinInterval & ", GETDATE())")
            sSQL.AppendLine(" DECLARE @ManifestTypeEnum AS INT = " & Val(eManifestType))

            sSQL.AppendLine(" INSERT INTO TriggerQueue_ManifestLine ") 'Start insert
            sSQL.AppendLine(" ( [TriggerQueueID] ") 'Reference to the actual TriggerQueue item fulfilled
            sSQL.AppendLine(" , [ManifestLineID] ")
            sSQL.AppendLine(" , [CompletedFlag] ")
            sSQL.AppendLine(" , [CompletedDateTime] ")
            sSQL.AppendLine(" , [ConsolidationGUID] ) ")

            sSQL.AppendLine(" SELECT ") 'Select which records to insert
            sSQL.AppendLine("   TriggerQueue.ID As TriggerQueueID ") 'As per above
            sSQL.AppendLine(" , TriggerQueue.ReferenceID As ManifestLineID ")
            sSQL.AppendLine(" , 1 As CompletedFlag ")
            sSQL.AppendLine(" , GETDATE() As CompletedDateTime ")
            sSQL.AppendLine(" , @GUID As ConsolidationGUID ")

            sSQL.AppendLine(" FROM TriggerQueue ")
            'Only want those that have NOT been processed as yet
            sSQL.AppendLine(" LEFT JOIN TriggerQueue_ManifestLine On (TriggerQueue_ManifestLine.TriggerQueueID = TriggerQueue.ID) ")
            ' The INNER JOIN drops queue rows whose ReferenceID has no TMS_ManifestLine or whose
            ' ManifestType differs, even if every other filter matches.
            sSQL.AppendLine(" INNER JOIN TMS_ManifestLine On (TMS_ManifestLine.ID = TriggerQueue.ReferenceID) AND (TMS_ManifestLine.ManifestType = @ManifestTypeEnum) ") 'Get the underlying record in order to check ManifestType
            sSQL.AppendLine(" WHERE ") 'Insert parameters
            sSQL.AppendLine("     (TriggerQueue.ReferenceTypeEnum = @ReferenceTypeEnum) ")
            sSQL.AppendLine(" AND (TriggerQueue.NewValue = @NewStatusID) ")
            sSQL.AppendLine(" AND (TriggerQueue_ManifestLine.ID IS NULL) ") 'We only want those NOT processed (flagged as completed) yet
            sSQL.AppendLine(" AND (TriggerQueue.LogDateTime < @DateTimeMinuteAgo) ")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' Builds an INSERT…SELECT that rolls the lines stamped with sGUID up into one row for each
    ''' consignment, manifest, manifest type and status. It relies on
    ''' GetSQL_InsertTriggerQueue_ManifestLine having already run with the same GUID, because it
    ''' reads only tracking rows carrying that GUID and CompletedFlag 1.
    ''' </summary>
    Public Shared Function GetSQL_InsertTriggerQueue_ManifestLines_Consolidated(ByVal typConnection As clsConnectionVars, ByVal sGUID As String, ByVal eTriggerReferenceType As e_TriggerReferenceType, ByVal lTrackingStatusID As Long) As String
        Dim sSQL As New Text.StringBuilder

        Try
            'Declare relevant params
            sSQL.AppendLine(" DECLARE @GUID AS VARCHAR(200) = " & typConnection.dbcConnector.Str2SQL(sGUID))
            sSQL.AppendLine(" DECLARE @ReferenceTypeEnum AS INT = " & Val(eTriggerReferenceType))
            sSQL.AppendLine(" DECLARE @NewStatusID AS INT = " & lTrackingStatusID)

            'Start Insert
            sSQL.AppendLine(" INSERT INTO TriggerQueue_ManifestLines_Consolidated ")
            sSQL.AppendLine(" ( ConsignmentID ")
            sSQL.AppendLine(" , ManifestID ")
            sSQL.AppendLine(" , ManifestType ")
            sSQL.AppendLine(" , ItemsAffected ")
            sSQL.AppendLine(" , NewStatus ")
            sSQL.AppendLine(" , StatusChangedDateTime ")
            sSQL.AppendLine(" , CompletedFlag ")
            sSQL.AppendLine(" , CompletedDateTime ")
            sSQL.AppendLine(" , ConsolidationGUID ) ")

            'Insert values
            sSQL.AppendLine(" SELECT  ")
            sSQL.AppendLine("   TMS_ManifestLine.ConsignmentID AS ConsignmentID  ")
            sSQL.AppendLine(" , TMS_ManifestLine.ManifestID AS ManifestID  ")
            sSQL.AppendLine(" , TMS_ManifestLine.ManifestType AS ManifestType  ")

            'Format list of item nos
            sSQL.AppendLine(" , (SELECT CONVERT(VARCHAR(500), STUFF(ISNULL(( ")
            sSQL.AppendLine("   SELECT ', ' + CONVERT(VARCHAR(500), TMS_CNItemLine.ItemNo) ")
            sSQL.AppendLine("   FROM TMS_ManifestLine AS InnerManifestLine  ")
            sSQL.AppendLine("   JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = InnerManifestLine.CNItemLineID ")
            sSQL.AppendLine("   JOIN TriggerQueue_ManifestLine ON TriggerQueue_ManifestLine.ManifestLineID = InnerManifestLine.ID ")

            sSQL.AppendLine("   WHERE TriggerQueue_ManifestLine.ConsolidationGUID = @GUID ")
            ' The inner query is matched on ConsignmentID only, so a consignment split over
            ' several manifests gets the same item list on each manifest's row.
            sSQL.AppendLine("   AND InnerManifestLine.ConsignmentID = TMS_ManifestLine.ConsignmentID ")

            sSQL.AppendLine("   FOR XML PATH('')),''),1,2,''))) AS ItemsAffected ")

            sSQL.AppendLine(" , TriggerQueue.NewValue AS NewStatusID ")

            'Record time of status change
            sSQL.AppendLine(" , MAX(TriggerQueue.LogDateTime) AS StatusChangedDateTime ")

            'New Admin fields
            sSQL.AppendLine(" , 1 AS CompletedFlag ")
            sSQL.AppendLine(" , GETDATE() AS CompletedDateTime ")
            sSQL.AppendLine(" , @GUID AS ConsolidationGUID ")

            sSQL.AppendLine(" FROM TMS_ManifestLine ")
            sSQL.AppendLine(" INNER JOIN TriggerQueue ON (TriggerQueue.ReferenceID = TMS_ManifestLine.ID) ")
            sSQL.AppendLine(" INNER JOIN TriggerQueue_ManifestLine ON (TriggerQueue_ManifestLine.TriggerQueueID = TriggerQueue.ID) ")

            'Insert parameters
            sSQL.AppendLine(" WHERE TriggerQueue.ReferenceTypeEnum = @ReferenceTypeEnum ")
            sSQL.AppendLine(" AND (TriggerQueue.NewValue = @NewStatusID) ")
            sSQL.AppendLine(" AND (TriggerQueue_ManifestLine.ConsolidationGUID = @GUID) ")
            sSQL.AppendLine(" AND (TriggerQueue_ManifestLine.CompletedFlag = 1) ")

            'Group by consignment, manifest, manifest type and status
            sSQL.AppendLine(" GROUP BY TMS_ManifestLine.ConsignmentID, TMS_ManifestLine.ManifestID, TMS_ManifestLine.ManifestType, TriggerQueue.NewValue ")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' Returns every TriggerQueue column for rows of the given reference type that have no tracking
    ''' row yet for eTriggerActionEnum. Different actions are tracked independently, so one queue
    ''' row can be returned for one action after another action has already handled it. Reference
    ''' types other than ManifestLine raise an exception that is caught here, and an empty DataSet
    ''' is returned.
    ''' </summary>
    Public Shared Function Get_TriggerQueue_ActionToProcess(ByVal typConnection As clsConnectionVars, ByVal eReferenceTypeEnum As e_TriggerReferenceType, ByVal eTriggerActionEnum As e_TriggerAction, Optional ByVal sTriggerQueueFieldName As String = "", Optional sOverrideOrderBy As String = "") As DataSet
        Dim sSQL As String = ""
        Dim dsData As New DataSet

        Try
            Dim sTriggerQueueTable As String = ""
            Dim sActionTable As String = ""
            ' Default order: NumField1, then NumField2, then log time. An override replaces the
            ' whole clause, so it must include the ORDER BY keywords itself.
            Dim sOrderBy As String = "Order By NumField1, NumField2, LogDateTime "

            'Get appropriate table & field missing already processed for action
            If eReferenceTypeEnum = e_TriggerReferenceType.ManifestLine Then
                sTriggerQueueTable = "TriggerQueue_ManifestLine"

            End If

            ' that is the default order by - but it can be overridden in the call
            If sOverrideOrderBy <> "" Then sOrderBy = sOverrideOrderBy

            If sTriggerQueueTable = "" Then
                Throw New Exception("in Get_TriggerQueue_ActionToProcess - Need to define table for enum " & eReferenceTypeEnum)
            End If

            'Build initial select
            sSQL = "SELECT TRG.* From TriggerQueue TRG"

            'Join to the relevant action table and ensure no records exist where the value has already been processed for the type of action
            sSQL &= " LEFT Join " & sTriggerQueueTable & " AS T ON T.TriggerQueueID = TRG.ID AND T.TriggerActionEnum = " & CInt(eTriggerActionEnum) & vbNewLine
            ' CInt writes the enum as its integer value, the form the ReferenceTypeEnum column is
            ' compared in here.
            sSQL &= " WHERE TRG.ReferenceTypeEnum = " & CInt(eReferenceTypeEnum) & vbNewLine
            'Omit record if it has already been processed for this particular action
            sSQL &= " AND T.ID IS NULL " & vbNewLine

            ' An empty field name leaves out the FieldName filter, and every field's changes for
            ' that reference type are returned.
            If sTriggerQueueFieldName <> "" Then
                'Still need to restrict on field allowing diff triggers to be implemented for a single record
                '  (ie. multiple fields with diff. data change triggers)
                sSQL &= " AND TRG.FieldName = " & typConnection.dbcConnector.Str2SQL(sTriggerQueueFieldName) & vbNewLine
            End If

            ' sOrderBy is appended last, after a line break, so a custom value must not add any
            ' more WHERE conditions.
            sSQL &= sOrderBy

            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return dsData
    End Function

    ''' <summary>
    ''' Records that eTriggerActionEnum has handled the given queue row by adding a tracking row of
    ''' ReferenceID, queue ID and action, which Get_TriggerQueue_ActionToProcess then leaves out.
    ''' Returns ExecSQL's result, or False when the reference type is not ManifestLine or an
    ''' exception occurs.
    ''' </summary>
    Public Shared Function TriggerQueue_ActionProcessed(ByVal typConnection As clsConnectionVars, ByVal typTriggerQueue As cls_TriggerQueue, ByVal eTriggerActionEnum As e_TriggerAction) As Boolean
        Dim blnResult As Boolean
        Dim sSQL As New DataSet
        Try
            Dim sTriggerQueueTable As String = ""
            Dim sTableKeyField As String = ""

            'Get appropriate table & field missing already processed for action
            If typTriggerQueue.ReferenceTypeEnum = e_TriggerReferenceType.ManifestLine Then
                sTriggerQueueTable = "TriggerQueue_ManifestLine"
                sTableKeyField = "ManifestLineID"
            End If

            ' Both the table and its key column are required; only ManifestLine sets them, so any
            ' other type ends in the catch with a False result.
            If sTriggerQueueTable = "" Or sTableKeyField = "" Then
                Throw New Exception("Need to define table and field for TriggerQueue ReferenceTypeEnum " & typTriggerQueue.ReferenceTypeEnum)
            End If

            Dim sSQL2 As String = ""

            ' The IF NOT EXISTS guard makes repeat calls for the same queue ID and action insert
            ' nothing, so calling twice still leaves exactly one tracking row.
            sSQL2 = " IF NOT EXISTS ( Select * FROM " & sTriggerQueueTable & " WHERE TriggerQueueID = " & typTriggerQueue.ID
            sSQL2 &= " AND TriggerActionEnum = " & CInt(eTriggerActionEnum) & ")" & vbNewLine
            sSQL2 &= " BEGIN " & vbNewLine

            sSQL2 &= " INSERT INTO " & sTriggerQueueTable & " (" & sTableKeyField & ", TriggerQueueID, TriggerActionEnum ) " & vbNewLine
            sSQL2 &= " VALUES ( " & typTriggerQueue.ReferenceID & ", " & typTriggerQueue.ID & "," & CInt(eTriggerActionEnum) & ")" & vbNewLine

            sSQL2 &= " END " & vbNewLine

            ' The guard and the INSERT go to the database as one batch through ExecSQL, without
            ' the explicit transaction used by the single-row writes above.
            blnResult = typConnection.dbcConnector.ExecSQL(sSQL2)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return blnResult
    End Function

End Class
