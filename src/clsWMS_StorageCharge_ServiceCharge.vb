' Reads, inserts, updates and deletes rows of the WMS_StorageCharge_ServiceCharge table, which
' pairs one storage charge ID with one service charge ID, and moves them in and out of
' cls_WMS_StorageCharge_ServiceCharge objects. The GetSQL_ functions only build SQL text by
' concatenating field values. The Insert and Update functions wrap one such statement in a
' transaction they begin, commit or roll back themselves. SaveStorageCharge_ServiceCharge sends
' batched inserts through ExecTransaction but never begins, commits or rolls back a transaction.
' Lookups flow from the ID overload to the clause overload, then to the SELECT builder, GetDataSet
' and Populate. Errors are reported through typConnection.chlHandler.Err_Handler rather than
' thrown.
Imports System.Data.SqlClient
Public Class clsWMS_StorageCharge_ServiceCharge

    ''' <summary>
    ''' Copies row iRow (the first row by default) of the dataset's first table into a new object.
    ''' An empty dataset, a connector error or an exception all return the object with its default
    ''' zero fields, so callers see ID 0 when nothing was found.
    ''' </summary>
    Public Shared Function Populate_WMS_StorageCharge_ServiceCharge(ByVal dtsDataset As DataSet, ByVal typConnection As ClsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_StorageCharge_ServiceCharge
        Dim datRow As DataRow
        Dim typWMS_StorageCharge_ServiceCharge As New cls_WMS_StorageCharge_ServiceCharge
        Try

            ' DatasetIsEmpty answers with three states rather than a Boolean, so a failed query is
            ' reported here instead of being treated as an empty result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                'do nothing
                Case DBConnector.TrueFalseErrorType.False
                    ' An iRow past the last row throws here, before any field is set; the Catch
                    ' reports it and the default object is returned.
                    datRow = dtsDataset.Tables(0).Rows(iRow)
                    ' Item returns Object and is assigned to Long without a cast, so a DBNull
                    ' value throws an invalid cast that the Catch reports.
                    typWMS_StorageCharge_ServiceCharge.ID = datRow.Item("ID")
                    typWMS_StorageCharge_ServiceCharge.StorageChargeID = datRow.Item("StorageChargeID")
                    typWMS_StorageCharge_ServiceCharge.ServiceChargeID = datRow.Item("ServiceChargeID")

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return typWMS_StorageCharge_ServiceCharge
    End Function
    ''' <summary>
    ''' Returns True only when both the execute and the commit succeed; any other outcome rolls back
    ''' and is reported.
    ''' </summary>
    Public Shared Function UpdateWMS_StorageCharge_ServiceCharge(ByVal typWMS_StorageCharge_ServiceCharge As cls_WMS_StorageCharge_ServiceCharge, ByVal typConnection As ClsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQLString As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQLString = GetSQL_Update_WMS_StorageCharge_ServiceCharge(typWMS_StorageCharge_ServiceCharge, typConnection)

            blnResult = typConnection.dbcConnector.ExecTransaction(sSQLString)
            If blnResult = True Then
                blnResult = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This one check covers both a failed execute and a failed commit, because blnResult
            ' is overwritten by the commit result.
            If blnResult = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            ' An exception after BeginTransaction would otherwise leave the transaction open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Follows the same transaction steps as the update function.
    ''' </summary>
    Public Shared Function InsertWMS_StorageCharge_ServiceCharge(ByVal typWMS_StorageCharge_ServiceCharge As cls_WMS_StorageCharge_ServiceCharge, ByVal typConnection As ClsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQLString As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQLString = GetSQL_Insert_WMS_StorageCharge_ServiceCharge(typWMS_StorageCharge_ServiceCharge, typConnection)

            blnResult = typConnection.dbcConnector.ExecTransaction(sSQLString)
            If blnResult = True Then
                blnResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnResult = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
                ' Unlike the update path, the connector's stored error is cleared once it has been
                ' reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Overwrites StorageChargeID on every item in the caller's list, then sends the inserts in
    ''' batches of 50 statements per ExecTransaction call. An empty list executes nothing and
    ''' returns False. When a batch fails the loop stops, and batches already sent are left for the
    ''' caller's transaction handling.
    ''' </summary>
    Public Shared Function SaveStorageCharge_ServiceCharge(ByVal lStorageChargeID As Long, ByVal lstServiceCharges As List(Of cls_WMS_StorageCharge_ServiceCharge), ByVal typConnection As ClsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim iCount As Integer = 0
            SaveStorageCharge_ServiceCharge = False
            ' Add the client service charges to the storage charges.
            For Each scServiceCharge As cls_WMS_StorageCharge_ServiceCharge In lstServiceCharges
                scServiceCharge.StorageChargeID = lStorageChargeID
                sSQL &= clsWMS_StorageCharge_ServiceCharge.GetSQL_Insert_WMS_StorageCharge_ServiceCharge(scServiceCharge, typConnection)
                iCount += 1
                ' For example, 120 items give batches of 50 and 50 inside the loop, then the
                ' remaining 20 after it, for three calls in all.
                If iCount >= 50 Then
                    SaveStorageCharge_ServiceCharge = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' sSQL is cleared before the failure check, so after Exit For the leftover
                    ' block below is skipped and the failed batch is not sent again.
                    sSQL = ""
                    If Not SaveStorageCharge_ServiceCharge Then Exit For
                    iCount = 0
                End If
            Next scServiceCharge
            ' Sends the final batch of fewer than 50 statements; the result of this call becomes
            ' the function's return value.
            If sSQL <> "" Then
                SaveStorageCharge_ServiceCharge = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           excError,
                                           MsgBoxStyle.Critical)
            SaveStorageCharge_ServiceCharge = False
        End Try
    End Function

    ''' <summary>
    ''' Leaves ID out of the column list so that the database supplies it. The leading and trailing
    ''' spaces keep statements apart when SaveStorageCharge_ServiceCharge appends them. For example,
    ''' StorageChargeID 7 with ServiceChargeID 3 gives "INSERT INTO
    ''' [WMS_StorageCharge_ServiceCharge] ( [StorageChargeID] , [ServiceChargeID] ) VALUES ( 7, 3
    ''' )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StorageCharge_ServiceCharge(ByVal typWMS_StorageCharge_ServiceCharge As cls_WMS_StorageCharge_ServiceCharge, ByVal typConnection As ClsConnectionVars) As String
        Dim strSQLString As String = ""
        Try
            With typWMS_StorageCharge_ServiceCharge
                strSQLString = " INSERT INTO [WMS_StorageCharge_ServiceCharge] "
                strSQLString &= " ( "
                strSQLString &= "  [StorageChargeID] "
                strSQLString &= ", [ServiceChargeID] "
                strSQLString &= " ) "
                strSQLString &= " VALUES "
                strSQLString &= " ( "
                strSQLString &= "  " & .StorageChargeID
                strSQLString &= ", " & .ServiceChargeID
                strSQLString &= " ) "
            End With
        Catch excError As Exception
            ' If building fails, the caller receives a call to the LogCriticalError procedure in
            ' place of the insert, so executing the result logs the failure instead of running
            ' partial SQL.
            strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return strSQLString
    End Function

    ''' <summary>
    ''' Rewrites both link columns of the row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StorageCharge_ServiceCharge(ByVal typWMS_StorageCharge_ServiceCharge As cls_WMS_StorageCharge_ServiceCharge, ByVal typConnection As ClsConnectionVars) As String
        Dim strSQLString As String = ""
        Try
            With typWMS_StorageCharge_ServiceCharge
                strSQLString = " UPDATE [WMS_StorageCharge_ServiceCharge] "
                strSQLString &= " SET "
                strSQLString &= "  [StorageChargeID] = " & .StorageChargeID
                strSQLString &= ", [ServiceChargeID] = " & .ServiceChargeID
                strSQLString &= " WHERE "
                strSQLString &= " [ID] "
                strSQLString &= " = "
                strSQLString &= .ID
            End With
        Catch excError As Exception
            ' Returns the same logging statement as the insert builder when building fails.
            strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return strSQLString
    End Function
    ''' <summary>
    ''' Only the object's ID is used; the other fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StorageCharge_ServiceCharge(ByVal typWMS_StorageCharge_ServiceCharge As cls_WMS_StorageCharge_ServiceCharge, ByVal typConnection As ClsConnectionVars) As String
        Dim strSQLString As String = ""
        Try
            strSQLString = " DELETE [WMS_StorageCharge_ServiceCharge] "
            strSQLString &= " WHERE "
            strSQLString &= " [ID] = " & typWMS_StorageCharge_ServiceCharge.ID
        Catch excError As Exception
            strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)

        End Try
        Return strSQLString
    End Function
    ''' <summary>
    ''' sCondition is appended as written, so it must bring its own keyword, such as " WHERE ...",
    ''' and a leading space. Leaving it empty selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StorageCharge_ServiceCharge(ByVal typConnection As ClsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQLString As String = ""
        Try
            strSQLString = " SELECT "
            strSQLString &= "  [ID] "
            strSQLString &= ", [StorageChargeID] "
            strSQLString &= ", [ServiceChargeID] "
            strSQLString &= " FROM [WMS_StorageCharge_ServiceCharge] "
            strSQLString &= sCondition
        Catch excError As Exception
            strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return strSQLString
    End Function


    ''' <summary>
    ''' Builds a WHERE clause on the ID and hands it to the clause overload, which the String
    ''' argument selects.
    ''' </summary>
    Public Shared Function GetWMS_StorageCharge_ServiceCharge(ByVal lWMS_StorageCharge_ServiceChargeID As Long, _
                                ByVal typConnection As ClsConnectionVars) As cls_WMS_StorageCharge_ServiceCharge
        Dim typWMS_StorageCharge_ServiceCharge As New cls_WMS_StorageCharge_ServiceCharge
        Try
            typWMS_StorageCharge_ServiceCharge = GetWMS_StorageCharge_ServiceCharge(" WHERE [ID] = " & lWMS_StorageCharge_ServiceChargeID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return typWMS_StorageCharge_ServiceCharge
    End Function
    ''' <summary>
    ''' Returns only the first matching row, even when the clause matches several.
    ''' </summary>
    Public Shared Function GetWMS_StorageCharge_ServiceCharge(ByVal sSearchClause As String, _
                                ByVal typConnection As ClsConnectionVars) As cls_WMS_StorageCharge_ServiceCharge
        Dim typWMS_StorageCharge_ServiceCharge As New cls_WMS_StorageCharge_ServiceCharge
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_WMS_StorageCharge_ServiceCharge(typConnection, sSearchClause)
            ' Index 0 takes the first row of the result.
            typWMS_StorageCharge_ServiceCharge = Populate_WMS_StorageCharge_ServiceCharge(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection, 0)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           excError, _
                                           MsgBoxStyle.Critical)
        End Try
        Return typWMS_StorageCharge_ServiceCharge
    End Function

End Class
