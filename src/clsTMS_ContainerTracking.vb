' Moves rows of the TMS_ContainerTracking table to and from cls_TMS_ContainerTracking objects by
' building T-SQL text and running it through the dbcConnector held in the supplied
' clsConnectionVars. Reads go from GetTMS_ContainerTracking through GetSQL_TMS_ContainerTracking
' and GetDataSet into Populate_TMS_ContainerTracking. Writes go from Insert or Update through the
' matching GetSQL builder into ExecSQL. All methods are Shared and keep no state of their own.
' Each Catch block reports through chlHandler.Err_Handler and then returns a default rather than
' rethrowing.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsTMS_ContainerTracking
    ''' <summary>
    ''' Copies row lRow of the first table into a new tracking object, with lRow defaulting to the
    ''' first row. The object is created before the Try, so a caller always gets an instance back,
    ''' never Nothing.
    ''' </summary>
    Public Shared Function Populate_TMS_ContainerTracking(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ContainerTracking

        Dim typTMS_ContainerTracking As New cls_TMS_ContainerTracking
        Try
            Dim typTrueFalse As TrueFalseErrorType
            'Check whether the dataset is populated
            typTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' A result of -1 means the emptiness check itself failed, so the connector's stored
            ' exception is reported. Any result other than -1 or 0 skips the copy and leaves every
            ' field at its default.
            If typTrueFalse = -1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typTrueFalse = 0 Then
                ' A row index past the end of the table throws, and the Catch below then returns
                ' the untouched object.
                With dtsDataset.Tables(0).Rows(lRow)
                    '----------------------------------------Integers----------------------------------------
                    typTMS_ContainerTracking.ID = CType(.Item("ID"), Long)
                    typTMS_ContainerTracking.ContainerID = CType(.Item("ContainerID"), Long)
                    typTMS_ContainerTracking.StatusID = CType(.Item("StatusID"), Long)
                    typTMS_ContainerTracking.DepotID = CType(.Item("DepotID"), Long)
                    typTMS_ContainerTracking.ManifestID = CType(.Item("ManifestID"), Long)
                    ' When ArrivedDate is null the field keeps the Date default (01/01/0001), and
                    ' a later Insert or Update writes that value back through Date2SQL.
                    If Not IsDBNull(.Item("ArrivedDate")) Then
                        typTMS_ContainerTracking.ArrivedDate = CType(.Item("ArrivedDate"), Date)
                    End If

                    typTMS_ContainerTracking.SenderReceiverID = CType(.Item("SenderReceiverID"), Long)
                    typTMS_ContainerTracking.ConsignmentID = CType(.Item("ConsignmentID"), Long)


                End With


            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' After an exception the returned object holds whatever fields were set before the
        ' failure.
        Return typTMS_ContainerTracking
    End Function

    ''' <summary>
    ''' Returns the Boolean from ExecSQL, so True means the connector reported success, not that a
    ''' row with that ID existed.
    ''' </summary>
    Public Shared Function UpdateTMS_ContainerTracking(ByVal typTMS_ContainerTracking As cls_TMS_ContainerTracking, ByVal typConnection As clsConnectionVars) As Boolean
        'Update a record in the database
        UpdateTMS_ContainerTracking = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_ContainerTracking(typTMS_ContainerTracking, typConnection)
            UpdateTMS_ContainerTracking = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False result is a failure the connector caught itself, so its stored exception is
            ' passed on to the handler.
            If UpdateTMS_ContainerTracking = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new row from the object's fields and reports the connector's success as a Boolean.
    ''' The object's ID is ignored and is not updated with the new key.
    ''' </summary>
    Public Shared Function InsertTMS_ContainerTracking(ByVal typTMS_ContainerTracking As cls_TMS_ContainerTracking, ByVal typConnection As clsConnectionVars) As Boolean
        'Insert a record into the database
        InsertTMS_ContainerTracking = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ContainerTracking(typTMS_ContainerTracking, typConnection)
            InsertTMS_ContainerTracking = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertTMS_ContainerTracking = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' With ContainerID 5, StatusID 2, DepotID 3, ManifestID 7, SenderReceiverID 9 and
    ''' ConsignmentID 11, the text ends "VALUES ( 5, 2, 3, 7, &lt;Date2SQL text&gt;, 9, 11 )". The
    ''' numbers go in as literal text, in the same order as the column list above.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ContainerTracking(ByVal typTMS_ContainerTracking As cls_TMS_ContainerTracking, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_ContainerTracking = ""
        Try
            With typTMS_ContainerTracking
                GetSQL_Insert_TMS_ContainerTracking = " INSERT INTO [TMS_ContainerTracking] "
                GetSQL_Insert_TMS_ContainerTracking &= " ( "
                GetSQL_Insert_TMS_ContainerTracking &= "  [ContainerID] "
                GetSQL_Insert_TMS_ContainerTracking &= ", [StatusID] "
                GetSQL_Insert_TMS_ContainerTracking &= ", [DepotID] "
                GetSQL_Insert_TMS_ContainerTracking &= ", [ManifestID] "
                GetSQL_Insert_TMS_ContainerTracking &= ", [ArrivedDate] "
                GetSQL_Insert_TMS_ContainerTracking &= ", [SenderReceiverID]"
                GetSQL_Insert_TMS_ContainerTracking &= ", [ConsignmentID]"
                GetSQL_Insert_TMS_ContainerTracking &= " ) "
                GetSQL_Insert_TMS_ContainerTracking &= " VALUES "
                GetSQL_Insert_TMS_ContainerTracking &= " ( "
                '-->> ID - not needed
                '--Integers ----------------------------------------
                GetSQL_Insert_TMS_ContainerTracking &= "  " & .ContainerID
                GetSQL_Insert_TMS_ContainerTracking &= ", " & .StatusID
                GetSQL_Insert_TMS_ContainerTracking &= ", " & .DepotID
                GetSQL_Insert_TMS_ContainerTracking &= ", " & .ManifestID
                ' The connector's Date2SQL turns ArrivedDate into the SQL literal. It is the only
                ' value not written as a bare number.
                GetSQL_Insert_TMS_ContainerTracking &= ", " & typConnection.dbcConnector.Date2SQL(.ArrivedDate)
                GetSQL_Insert_TMS_ContainerTracking &= ", " & .SenderReceiverID
                GetSQL_Insert_TMS_ContainerTracking &= ",  " & .ConsignmentID
                GetSQL_Insert_TMS_ContainerTracking &= " ) "
            End With
        Catch ex As Exception
            ' On failure the builder returns a call to LogCriticalError carrying this method's
            ' name. A caller that executes the result then runs that procedure instead of an empty
            ' or half-built statement.
            GetSQL_Insert_TMS_ContainerTracking = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column except ID from the object. With ID 42 the text ends " WHERE  [ID]  =
    ''' 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ContainerTracking(ByVal typTMS_ContainerTracking As cls_TMS_ContainerTracking, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_ContainerTracking = ""
        Try
            With typTMS_ContainerTracking
                GetSQL_Update_TMS_ContainerTracking = " UPDATE [TMS_ContainerTracking] "
                GetSQL_Update_TMS_ContainerTracking &= " SET "
                GetSQL_Update_TMS_ContainerTracking &= "  [ContainerID] = " & .ContainerID
                GetSQL_Update_TMS_ContainerTracking &= ", [StatusID] = " & .StatusID
                GetSQL_Update_TMS_ContainerTracking &= ", [DepotID] = " & .DepotID
                GetSQL_Update_TMS_ContainerTracking &= ", [ManifestID] = " & .ManifestID
                GetSQL_Update_TMS_ContainerTracking &= ", [ArrivedDate] = " & typConnection.dbcConnector.Date2SQL(.ArrivedDate)
                GetSQL_Update_TMS_ContainerTracking &= ", [SenderReceiverID] = " & .SenderReceiverID
                GetSQL_Update_TMS_ContainerTracking &= ", [ConsignmentID] = " & .ConsignmentID
                GetSQL_Update_TMS_ContainerTracking &= " WHERE "
                GetSQL_Update_TMS_ContainerTracking &= " [ID] "
                GetSQL_Update_TMS_ContainerTracking &= " = "
                ' The row is matched only by .ID. An object never loaded from the database has ID
                ' 0 and so targets the row with ID 0.
                GetSQL_Update_TMS_ContainerTracking &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_ContainerTracking = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds " DELETE [TMS_ContainerTracking]  WHERE  [ID] = 42" for ID 42; no method here
    ''' executes it. T-SQL accepts DELETE without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ContainerTracking(ByVal typTMS_ContainerTracking As cls_TMS_ContainerTracking, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_ContainerTracking = ""
        Try
            GetSQL_Delete_TMS_ContainerTracking = " DELETE [TMS_ContainerTracking] "
            GetSQL_Delete_TMS_ContainerTracking &= " WHERE "
            GetSQL_Delete_TMS_ContainerTracking &= " [ID] = " & typTMS_ContainerTracking.ID
        Catch ex As Exception
            GetSQL_Delete_TMS_ContainerTracking = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT for every tracking column, and the read methods rely on this column list.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ContainerTracking(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional ByVal bTop1 As Boolean = False) As String
        GetSQL_TMS_ContainerTracking = ""
        Try
            GetSQL_TMS_ContainerTracking = " SELECT "
            ' TOP 1 is placed before the column list. Without an ORDER BY in sCondition, which row
            ' comes back is up to the database.
            If bTop1 = True Then
                GetSQL_TMS_ContainerTracking &= " TOP 1 "
            End If
            GetSQL_TMS_ContainerTracking &= "  [ID] "
            GetSQL_TMS_ContainerTracking &= ", [ContainerID] "
            GetSQL_TMS_ContainerTracking &= ", [StatusID] "
            GetSQL_TMS_ContainerTracking &= ", [DepotID] "
            GetSQL_TMS_ContainerTracking &= ", [ManifestID] "
            GetSQL_TMS_ContainerTracking &= ", [ArrivedDate] "
            GetSQL_TMS_ContainerTracking &= ", [SenderReceiverID]"
            GetSQL_TMS_ContainerTracking &= ", [ConsignmentID]"
            GetSQL_TMS_ContainerTracking &= " FROM [TMS_ContainerTracking] "
            ' sCondition is appended verbatim after the FROM clause. It must carry its own WHERE
            ' or ORDER BY and a leading space, and an empty string selects every row.
            GetSQL_TMS_ContainerTracking &= sCondition

        Catch ex As Exception
            GetSQL_TMS_ContainerTracking = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Private helper for GetNoTrackingRecordsForContainer. Unlike the other builders it returns an
    ''' empty string on failure, not the LogCriticalError call.
    ''' </summary>
    Private Shared Function GetSQLCountNoTrackingRecordsForContainer(ByVal lContainerID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQLCountNoTrackingRecordsForContainer = ""
        Try
            ' For container 8 this gives "SELECT Count(*) from TMS_ContainerTracking Where
            ' ContainerID = 8".
            GetSQLCountNoTrackingRecordsForContainer = "SELECT Count(*) from TMS_ContainerTracking Where ContainerID = " & lContainerID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetSQLLatestTrackingRecordForContainer(ByVal lContainerID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQLLatestTrackingRecordForContainer = ""
        Try
            ' The row with the highest ID counts as the latest. The * select keeps the column
            ' names, so the result can be passed to Populate_TMS_ContainerTracking.
            GetSQLLatestTrackingRecordForContainer = "SELECT TOP 1  *  from TMS_ContainerTracking Where ContainerID = " & lContainerID & " order by id desc "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by primary key by turning the ID into a WHERE clause for the string
    ''' overload.
    ''' </summary>
    Public Shared Function GetTMS_ContainerTracking(ByVal lTMS_ContainerTrackingID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ContainerTracking
        GetTMS_ContainerTracking = New cls_TMS_ContainerTracking
        Try
            ' The String argument selects the search-clause overload, so this call does not
            ' recurse into itself.
            GetTMS_ContainerTracking = GetTMS_ContainerTracking(" WHERE [ID] = " & lTMS_ContainerTrackingID, typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs any search clause and returns the first row of the result as an object. When no row
    ''' matches, the result is a default object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_ContainerTracking(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bTop1 As Boolean = False) As cls_TMS_ContainerTracking
        GetTMS_ContainerTracking = New cls_TMS_ContainerTracking
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ContainerTracking(sSearchClause, typConnection, bTop1)
            ' Populate is called without lRow, so only the first returned row is used even when
            ' several match.
            GetTMS_ContainerTracking = Populate_TMS_ContainerTracking(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Sets StatusID on the tracking row with the highest ID for one container and leaves that
    ''' container's earlier rows unchanged. It only returns the text.
    ''' </summary>
    Public Shared Function GetSQL_SetLastContainerStatus(ByVal lContainerID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_SetLastContainerStatus = ""
        Try
            GetSQL_SetLastContainerStatus = ""
            GetSQL_SetLastContainerStatus &= " UPDATE TMS_ContainerTracking " & vbNewLine
            GetSQL_SetLastContainerStatus &= " SET  " & vbNewLine
            GetSQL_SetLastContainerStatus &= "       StatusID = " & lStatusID & vbNewLine
            GetSQL_SetLastContainerStatus &= " FROM " & vbNewLine
            GetSQL_SetLastContainerStatus &= "       TMS_ContainerTracking " & vbNewLine
            GetSQL_SetLastContainerStatus &= " INNER JOIN " & vbNewLine
            GetSQL_SetLastContainerStatus &= " ( " & vbNewLine
            GetSQL_SetLastContainerStatus &= "       SELECT " & vbNewLine
            ' Max(ID) per ContainerID picks the newest row. Since the WHERE allows one
            ' ContainerID, GROUP BY gives at most one row.
            GetSQL_SetLastContainerStatus &= "           Max(ID) AS ID " & vbNewLine
            GetSQL_SetLastContainerStatus &= "       FROM " & vbNewLine
            GetSQL_SetLastContainerStatus &= "           TMS_ContainerTracking " & vbNewLine
            GetSQL_SetLastContainerStatus &= "       WHERE " & vbNewLine
            GetSQL_SetLastContainerStatus &= "           ContainerID = " & lContainerID & vbNewLine
            GetSQL_SetLastContainerStatus &= "       GROUP BY ContainerID " & vbNewLine
            ' Joining on that single ID restricts the UPDATE to one row. If the container has no
            ' tracking rows the subquery is empty and nothing changes.
            GetSQL_SetLastContainerStatus &= " ) AS MaxCT ON TMS_ContainerTracking.ID = MaxCT.ID " & vbNewLine

        Catch ex As Exception
            GetSQL_SetLastContainerStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Counts the tracking rows for a container. Because 0 is also returned on any failure, a zero
    ''' result does not prove the container has no rows.
    ''' </summary>
    Public Shared Function GetNoTrackingRecordsForContainer(ByVal lContainerID As Long, ByVal typConnection As clsConnectionVars) As Integer
        GetNoTrackingRecordsForContainer = 0
        Try
            Dim sSQL As String = GetSQLCountNoTrackingRecordsForContainer(lContainerID, typConnection)

            ' Count(*) always returns a single row and column, so cell (0,0) holds the total.
            GetNoTrackingRecordsForContainer = CType(typConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows(0).Item(0), Integer)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
