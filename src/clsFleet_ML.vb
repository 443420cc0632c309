''' <summary>
''' Builds and runs SQL for the per-language rows of the Fleet_ML table, each keyed by a fleet's ID
''' and the handler's current language ID. Update_Fleet_ML is the entry point: it calls
''' IsExist_Fleet_ML, which runs the SELECT text from GetSQL_Fleet_ML, and then picks either the
''' UPDATE or the INSERT text and executes it as a transaction. If building the text throws, each
''' SQL builder reports the exception through the shared error handler. It then returns an "EXEC
''' LogCriticalError" call naming itself, so callers still get a string to run.
''' </summary>
Public Class clsFleet_ML
#Region "public function Fleet_ML Insert Query"
    Public Shared Function GetSQL_Insert_Fleet_ML(ByVal typFleet_ML As cls_Fleet, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Try

            With typFleet_ML

                sSql = " INSERT INTO [Fleet_ML] "
                sSql += " ( "
                sSql += "  [FleetNo] "
                sSql += ", [AccessoryEquipment] "
                sSql += ", [EngineModelSeries] "
                sSql += ", [FleetID] "
                sSql += ", [LanguageID] "
                sSql += " ) "
                sSql += " VALUES "
                sSql += " ( "
                ' Text columns are passed through Str2SQL, while the fleet ID and language ID are
                ' appended as bare numbers.
                sSql += "  " & typConnection.dbcConnector.Str2SQL(.FleetNo)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.AccessoryEquipment)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.EngineModelSeries)
                sSql += ", " & .ID
                ' LanguageID comes from the connection's current language, not from the fleet
                ' object, so saving the same fleet under another language creates a separate row.
                sSql += ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSql += " ) "

            End With

        Catch ex As Exception
            ' On failure the text becomes a stored procedure call, for example "EXEC
            ' LogCriticalError 'GetSQL_Insert_Fleet_ML'", so executing the returned string still
            ' reaches the database.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function
#End Region

#Region "public function Fleet_ML Update Query"
    Public Shared Function GetSQL_Update_Fleet_ML(ByVal typFleet_ML As cls_Fleet, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Try

            With typFleet_ML

                sSql = " UPDATE [Fleet_ML] "
                sSql += " SET "
                sSql += " [FleetNo] = " & typConnection.dbcConnector.Str2SQL(.FleetNo) & ", "
                sSql += " [AccessoryEquipment] = " & typConnection.dbcConnector.Str2SQL(.AccessoryEquipment) & ", "
                sSql += " [EngineModelSeries] = " & typConnection.dbcConnector.Str2SQL(.EngineModelSeries) & " "
                sSql += " WHERE "
                ' Matching on both FleetID and LanguageID limits the update to the row for the
                ' current language.
                sSql += " [FleetID] = " & .ID
                sSql += " AND "
                sSql += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function
#End Region

#Region "public function Fleet_ML  Query"
    Public Shared Function GetSQL_Fleet_ML(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Try

            sSql = " SELECT "
            sSql += "  [ID] "
            sSql += ", [FleetNo] "
            sSql += ", [AccessoryEquipment] "
            sSql += ", [EngineModelSeries] "
            sSql += ", [FleetID] "
            sSql += ", [LanguageID] "
            sSql += " FROM [Fleet_ML] "
            ' The condition is appended verbatim, so it must start with its own WHERE. An empty
            ' condition selects every row.
            sSql += sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function
#End Region

    Public Overloads Shared Function Update_Fleet_ML(ByVal typFleet As cls_Fleet, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQl As String = ""
            ' The existence check uses the same language ID that the builders embed, so the choice
            ' between update and insert matches the row the SQL will target.
            If IsExist_Fleet_ML(typFleet.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQl = GetSQL_Update_Fleet_ML(typFleet, typConnection)
            Else
                sSQl = GetSQL_Insert_Fleet_ML(typFleet, typConnection)
            End If


            ' When ExecTransaction returns False, the connector's stored exception is reported and
            ' the result stays False.
            If typConnection.dbcConnector.ExecTransaction(sSQl) Then
                blnReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    Public Shared Function IsExist_Fleet_ML(ByVal lFleetID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            ' For fleet 42 in language 1, this yields "... FROM [Fleet_ML]  WHERE [FleetID] = 42
            ' AND [LanguageID] = 1".
            sSql = GetSQL_Fleet_ML(" WHERE [FleetID] = " & lFleetID & " AND [LanguageID] = " & iLanguageID, typConnection)

            Dim dsCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            ' DatasetIsEmpty returns -1 for an error, which is reported, 1 for no rows, and 0 when
            ' at least one row matched. Only 0 counts as existing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCheck)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case 1
                    Return False
                Case 0
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This is reached after an exception, or when DatasetIsEmpty returns a code the Select
        ' Case does not handle.
        Return False
    End Function

End Class
