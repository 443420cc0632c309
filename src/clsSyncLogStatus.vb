' Maps rows of the SyncLogStatus table to cls_SyncLogStatus objects and back by building SQL as
' concatenated text and running it through the connector held in the clsConnectionVars argument.
' Reads go from GetSQL_SyncLogStatus, which appends a caller's clause to a fixed column list,
' through the connector's GetDataSet into Populate_SyncLogStatusList, which turns each row into an
' object. Writes go from the GetSQL_Insert and GetSQL_Update builders to ExecSQL, and the
' connector's Boolean comes back to the caller. All methods are Shared and keep no state of their
' own, since the connector and the error handler arrive in typConnection on every call. Each
' method catches exceptions, passes them to chlHandler.Err_Handler and then falls back to a value
' such as an empty list, a default object, False or a LogCriticalError statement.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary

Public Class clsSyncLogStatus


    ''' <summary>
    ''' Turns the first table of the dataset into objects, reading each column by name so the column
    ''' order of the SELECT does not matter.
    ''' </summary>
    Public Shared Function Populate_SyncLogStatusList(ByVal dtsDataset As DataSet, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal iRow As Integer = 0) As List(Of cls_SyncLogStatus)

        Dim lstReturnList As New List(Of cls_SyncLogStatus)

        Try

            ' The connector decides the path: Error reports the connector's stored exception and
            ' returns an empty list, True (empty) returns an empty list, and any other result
            ' falls through to the row loop.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                           typConnection.dbcConnector.GetErrorException, _
                                                           MsgBoxStyle.Critical)
                    Return lstReturnList

                Case DBConnector.TrueFalseErrorType.True
                    'No error but empty
                    Return lstReturnList

            End Select
            Dim clsSyncLogStatus As cls_SyncLogStatus = Nothing
            ' Each row gets a fresh object. If a conversion throws, for example CDate on a NULL
            ' date column whose ToString is empty, the Catch below runs and the list returned
            ' holds only the rows converted before that row.
            For Each Row As DataRow In dtsDataset.Tables(0).Rows

                clsSyncLogStatus = New cls_SyncLogStatus
                clsSyncLogStatus.ID = CLng(Row.Item("ID"))
                clsSyncLogStatus.ClassName = Row.Item("ClassName").ToString
                ' Dates pass through their text form, so CDate parses that text under the current
                ' culture's settings.
                clsSyncLogStatus.SyncRequestDateTime = CDate(Row.Item("SyncRequestDateTime").ToString)
                clsSyncLogStatus.LastGetSyncDateTime = CDate(Row.Item("LastGetSyncDateTime").ToString)
                clsSyncLogStatus.LastGetSyncGUID = Row.Item("LastGetSyncGUID")
                clsSyncLogStatus.WarehouseID = CInt(Row.Item("WarehouseID"))
                clsSyncLogStatus.SyncStatus = CInt(Row.Item("SyncStatus"))
                clsSyncLogStatus.LastPostSyncDateTime = CDate(Row.Item("LastPostSyncDateTime").ToString)
                clsSyncLogStatus.LastPostSyncGUID = Row.Item("LastPostSyncGUID")
                clsSyncLogStatus.SyncConfigID = CLng(Row.Item("SyncConfigID"))

                lstReturnList.Add(clsSyncLogStatus)

            Next
        
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                    ex, _
                                                    MsgBoxStyle.Critical)
        End Try


        Return lstReturnList

    End Function

    ''' <summary>
    ''' Builds the UPDATE text with GetSQL_Update_SyncLogStatus and runs it with ExecSQL, returning
    ''' that result. An exception raised here also yields False, because blnOK starts False and only
    ''' ExecSQL sets it.
    ''' </summary>
    Public Shared Function UpdateSyncLogStatus(ByVal typSyncLogStatus As cls_SyncLogStatus, _
                                  ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try
            Dim sSQL As String = GetSQL_Update_SyncLogStatus(typSyncLogStatus, typConnection)

            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnOK = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                       typConnection.dbcConnector.GetErrorException, _
                                                       MsgBoxStyle.Critical)

                ' Comes after the report, in the same order as in InsertSyncLogStatus, so the
                ' error is read before ClearErrorException is called.
                typConnection.dbcConnector.ClearErrorException()

            End If
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                                          ex, _
                                                                          MsgBoxStyle.Critical)
        End Try


        Return blnOK

    End Function


    ''' <summary>
    ''' Follows the same flow as UpdateSyncLogStatus with the INSERT text. If the builder failed,
    ''' sSQL holds the LogCriticalError statement, and that is what ExecSQL runs.
    ''' </summary>
    Public Shared Function InsertSyncLogStatus(ByVal typSyncLogStatus As cls_SyncLogStatus, _
                                               ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try
            Dim sSQL As String = GetSQL_Insert_SyncLogStatus(typSyncLogStatus, typConnection)

            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnOK = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                       typConnection.dbcConnector.GetErrorException, _
                                                       MsgBoxStyle.Critical)

                typConnection.dbcConnector.ClearErrorException()

            End If
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                                          ex, _
                                                                          MsgBoxStyle.Critical)
        End Try


        Return blnOK

    End Function

    ''' <summary>
    ''' Produces one INSERT that names nine columns in a fixed order, and the VALUES part below must
    ''' follow that order position by position. ID is left out, so the object's ID is never written.
    ''' Text, date and GUID values go through Str2SQL, while WarehouseID, SyncStatus and
    ''' SyncConfigID are appended as bare numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SyncLogStatus(ByVal typSyncLogStatus As cls_SyncLogStatus, _
                                          ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_SyncLogStatus = ""

        Try
            With typSyncLogStatus
                GetSQL_Insert_SyncLogStatus = " INSERT INTO [SyncLogStatus] "
                GetSQL_Insert_SyncLogStatus &= " ( "

                GetSQL_Insert_SyncLogStatus &= "  [ClassName] "
                GetSQL_Insert_SyncLogStatus &= ", [SyncRequestDateTime] "
                GetSQL_Insert_SyncLogStatus &= ", [LastGetSyncDateTime] "
                GetSQL_Insert_SyncLogStatus &= ", [LastGetSyncGUID] "
                GetSQL_Insert_SyncLogStatus &= ", [WarehouseID] "
                GetSQL_Insert_SyncLogStatus &= ", [SyncStatus] "
                GetSQL_Insert_SyncLogStatus &= ", [LastPostSyncDateTime] "
                GetSQL_Insert_SyncLogStatus &= ", [LastPostSyncGUID] "
                GetSQL_Insert_SyncLogStatus &= ", [SyncConfigID] "
                GetSQL_Insert_SyncLogStatus &= " ) "
                GetSQL_Insert_SyncLogStatus &= " VALUES "
                GetSQL_Insert_SyncLogStatus &= " ( "

                GetSQL_Insert_SyncLogStatus &= "  " & typConnection.dbcConnector.Str2SQL(CStr(.ClassName))
                ' For 14:05:09 at UTC+2, the time part renders as "14:05:09 +02:00". The month
                ' is numeric and the invariant culture is used, so the text does not depend on
                ' the current culture.
                GetSQL_Insert_SyncLogStatus &= ", " & typConnection.dbcConnector.Str2SQL(.SyncRequestDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Insert_SyncLogStatus &= ", " & typConnection.dbcConnector.Str2SQL(.LastGetSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Insert_SyncLogStatus &= ", " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString)
                ' Concatenating an integer with & gives its digit text, so a WarehouseID of 3 adds
                ' ", 3".
                GetSQL_Insert_SyncLogStatus &= ", " & (.WarehouseID)
                GetSQL_Insert_SyncLogStatus &= ", " & (.SyncStatus)
                GetSQL_Insert_SyncLogStatus &= ", " & typConnection.dbcConnector.Str2SQL(.LastPostSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Insert_SyncLogStatus &= ", " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString)
                GetSQL_Insert_SyncLogStatus &= ", " & (.SyncConfigID)
                GetSQL_Insert_SyncLogStatus &= " ) "
            End With
        Catch ex As Exception

            ' On any failure the half-built text is replaced by a call such as EXEC
            ' LogCriticalError 'GetSQL_Insert_SyncLogStatus'. A caller that executes the result
            ' then runs that procedure instead of a partial INSERT.
            GetSQL_Insert_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                       ex, _
                                                       MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Sets all nine data columns using the same formatting as the insert builder, ClassName
    ''' included.
    ''' </summary>
    Public Shared Function GetSQL_Update_SyncLogStatus(ByVal typSyncLogStatus As cls_SyncLogStatus, _
                                          ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_SyncLogStatus = ""

        Try
            With typSyncLogStatus
                GetSQL_Update_SyncLogStatus = " UPDATE [SyncLogStatus] "
                GetSQL_Update_SyncLogStatus &= " SET "

                GetSQL_Update_SyncLogStatus &= "  [ClassName] = " & typConnection.dbcConnector.Str2SQL(CStr(.ClassName))
                GetSQL_Update_SyncLogStatus &= ", [SyncRequestDateTime] = " & typConnection.dbcConnector.Str2SQL(.SyncRequestDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Update_SyncLogStatus &= ", [LastGetSyncDateTime] = " & typConnection.dbcConnector.Str2SQL(.LastGetSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Update_SyncLogStatus &= ", [LastGetSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString)
                GetSQL_Update_SyncLogStatus &= ", [WarehouseID] = " & (.WarehouseID)
                GetSQL_Update_SyncLogStatus &= ", [SyncStatus] = " & (.SyncStatus)
                GetSQL_Update_SyncLogStatus &= ", [LastPostSyncDateTime] = " & typConnection.dbcConnector.Str2SQL(.LastPostSyncDateTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Update_SyncLogStatus &= ", [LastPostSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString)
                GetSQL_Update_SyncLogStatus &= ", [SyncConfigID] = " & (.SyncConfigID)

                ' Rows are matched on ClassName, not ID, so every row with that ClassName gets
                ' these values. The SET for ClassName writes back the same value the WHERE matches
                ' on.
                GetSQL_Update_SyncLogStatus &= " WHERE "
                GetSQL_Update_SyncLogStatus &= " [ClassName] = " & typConnection.dbcConnector.Str2SQL(typSyncLogStatus.ClassName)
            End With
        Catch ex As Exception

            ' Uses the same fallback as the insert builder, carrying this method's name.
            GetSQL_Update_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                       ex, _
                                                       MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Targets one ID, so ID 42 gives DELETE [SyncLogStatus] WHERE [ID] = 42. This method only
    ''' returns text, and no method in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SyncLogStatus(ByVal typSyncLogStatus As cls_SyncLogStatus, _
                                           ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_SyncLogStatus = ""

        Try

            GetSQL_Delete_SyncLogStatus = " DELETE [SyncLogStatus] "
            GetSQL_Delete_SyncLogStatus &= " WHERE "
            GetSQL_Delete_SyncLogStatus &= " [ID] = " & (typSyncLogStatus.ID)

        Catch ex As Exception

            GetSQL_Delete_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, _
                                                      MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the fixed ten-column SELECT with sCondition appended word for word after a trailing
    ''' space. The clause must therefore carry its own keyword, as in "WHERE [ID] = 7". The default
    ''' empty string selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_SyncLogStatus(ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal sCondition As String = "") As String

        GetSQL_SyncLogStatus = ""

        Try
            GetSQL_SyncLogStatus = " SELECT "
            GetSQL_SyncLogStatus &= "  [ID] "
            GetSQL_SyncLogStatus &= ", [ClassName] "
            GetSQL_SyncLogStatus &= ", [SyncRequestDateTime] "
            GetSQL_SyncLogStatus &= ", [LastGetSyncDateTime] "
            GetSQL_SyncLogStatus &= ", [LastGetSyncGUID] "
            GetSQL_SyncLogStatus &= ", [WarehouseID] "
            GetSQL_SyncLogStatus &= ", [SyncStatus] "
            GetSQL_SyncLogStatus &= ", [LastPostSyncDateTime] "
            GetSQL_SyncLogStatus &= ", [LastPostSyncGUID] "
            GetSQL_SyncLogStatus &= ", [SyncConfigID] "
            GetSQL_SyncLogStatus &= " FROM [SyncLogStatus] "

            GetSQL_SyncLogStatus &= sCondition
        Catch ex As Exception

            GetSQL_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, _
                                                      MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' Turns the ID into a clause, so 7 becomes " WHERE [ID] = 7", and hands it to the String
    ''' overload, which is chosen because the concatenation yields a String. The object created
    ''' first is returned only if that call throws.
    ''' </summary>
    Public Shared Function GetSyncLogStatus(ByVal lSyncLogStatusID As Long,
                                            ByVal typConnection As clsConnectionVars) As cls_SyncLogStatus

        GetSyncLogStatus = New cls_SyncLogStatus

        Try
            GetSyncLogStatus = GetSyncLogStatus(" WHERE [ID] = " & lSyncLogStatusID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     ex, _
                                                     MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first row the clause matches, or a new default object when nothing matches. A
    ''' read failure already reported by Populate_SyncLogStatusList also produces the default
    ''' object.
    ''' </summary>
    Public Shared Function GetSyncLogStatus(ByVal sSearchClause As String,
                                            ByVal typConnection As clsConnectionVars) As cls_SyncLogStatus

        Dim lstReturnList As New List(Of cls_SyncLogStatus)
        Dim sSQL As String

        Try

            sSQL = GetSQL_SyncLogStatus(typConnection, sSearchClause)
            lstReturnList = Populate_SyncLogStatusList(typConnection.dbcConnector.GetDataSet(sSQL),
                                                       typConnection,
                                                       0)
            If lstReturnList.Count > 0 Then Return lstReturnList(0)

            Return New cls_SyncLogStatus

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     ex, _
                                                     MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Takes the same query path as the String GetSyncLogStatus but returns every matching row. The
    ''' empty list assigned first is what the caller gets if an exception reaches the Catch.
    ''' </summary>
    Public Shared Function GetSyncLogStatusList(ByVal sSearchClause As String,
                                                ByVal typConnection As clsConnectionVars) As List(Of cls_SyncLogStatus)

        GetSyncLogStatusList = New List(Of cls_SyncLogStatus)
        Dim sSQL As String

        Try

            sSQL = GetSQL_SyncLogStatus(typConnection, sSearchClause)
            Return (Populate_SyncLogStatusList(typConnection.dbcConnector.GetDataSet(sSQL),
                                               typConnection,
                                               0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, _
                                                      MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Reports whether a row other than lExceptID already holds ClassName sCode. For example, sCode
    ''' "Orders" with lExceptID 5 queries WHERE [ClassName] = ... AND [ID] &lt;&gt; 5. The default
    ''' of 0 excludes only a row whose ID is 0.
    ''' </summary>
    Public Shared Function IsExist_SyncLogStatus(ByVal sCode As String, _
                                                 ByVal typConnection As clsConnectionVars, _
                                                 Optional ByVal lExceptID As Long = 0) As Boolean

        IsExist_SyncLogStatus = False

        Dim sSQL As String

        Try
            Dim DataSet As DataSet = Nothing

            sSQL = GetSQL_SyncLogStatus(typConnection, " WHERE [ClassName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & (lExceptID))
            DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A result of False means rows came back, so a match exists. Both True (empty) and
            ' Error give False, which means a failed query reads as no match.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(DataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                           typConnection.dbcConnector.GetErrorException, _
                                                           MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  ex, _
                                                  MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception, and returns the False set at the start.
        Return IsExist_SyncLogStatus

    End Function

End Class
