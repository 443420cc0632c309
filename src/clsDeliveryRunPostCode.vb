''' <summary>
''' Performs the same work for DeliveryRunPostCode: reading a view row into cls_DeliveryRunPostCode,
''' building SQL text, and running it. A single insert or update goes through ExecSQL, and a failed
''' result is reported with the connector's stored error. The run-level save deletes all postcodes
''' of a run, then inserts the in-memory list one ExecTransaction at a time. Errors reach
''' typConnection.chlHandler and are not rethrown.
''' </summary>
Public Class clsDeliveryRunPostCode

    ''' <summary>
    ''' PostCode and Suburb go through ToString, so a DBNull becomes empty text. ID and
    ''' DeliveryRunID convert implicitly, so a DBNull there throws into the handler. An iRow at or
    ''' past Count returns a default object with ID 0.
    ''' </summary>
    Public Shared Function Populate_DeliveryRunPostCode(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars) As DBStructure.cls_DeliveryRunPostCode

        Dim typDeliveryRunPostCode As DBStructure.cls_DeliveryRunPostCode = New DBStructure.cls_DeliveryRunPostCode()
        Dim dtv_row As DataRowView

        Try
            ' A missing view or table is reported with the connector's last stored error
            ' exception.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then
                dtv_row = dtvLines.Item(iRow)
                typDeliveryRunPostCode.ID = dtv_row.Item("ID")
                typDeliveryRunPostCode.DeliveryRunID = dtv_row.Item("DeliveryRunID")
                typDeliveryRunPostCode.PostCode = dtv_row.Item("PostCode").ToString
                typDeliveryRunPostCode.Suburb = dtv_row.Item("Suburb").ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return typDeliveryRunPostCode

    End Function

    ''' <summary>
    ''' A False from ExecSQL is reported with the connector's stored error and then returned. An
    ''' exception is reported too and leaves Result False.
    ''' </summary>
    Public Shared Function UpdateDeliveryRunPostCode(ByVal typDeliveryRunPostCode As DBStructure.cls_DeliveryRunPostCode, ByVal typConnection As clsConnectionVars) As Boolean

        Dim Result As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_DeliveryRunPostCode(typDeliveryRunPostCode, typConnection)
            Result = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not Result Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' DeliveryRunID is not stamped here, unlike in SaveDeliveryRunPostCodes, so the caller must
    ''' set it before the call.
    ''' </summary>
    Public Shared Function InsertDeliveryRunPostCode(ByVal typDeliveryRunPostCode As DBStructure.cls_DeliveryRunPostCode, ByVal typConnection As clsConnectionVars) As Boolean

        Dim Result As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_DeliveryRunPostCode(typDeliveryRunPostCode, typConnection)
            Result = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not Result Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Text values pass through Str2SQL, while DeliveryRunID is concatenated as a bare number. ID
    ''' is not written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DeliveryRunPostCode(ByVal typDeliveryRunPostCode As DBStructure.cls_DeliveryRunPostCode, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typDeliveryRunPostCode
                sSQL = " INSERT INTO [DeliveryRunPostCode] "
                sSQL &= " ( "
                sSQL &= "  [DeliveryRunID] "
                sSQL &= ", [PostCode] "
                sSQL &= ", [Suburb] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .DeliveryRunID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PostCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Suburb)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the caller receives a logging call in place of a half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Unlike the day update, this also rewrites DeliveryRunID, so it can move a postcode to
    ''' another run. The row is chosen by its own ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryRunPostCode(ByVal typDeliveryRunPostCode As DBStructure.cls_DeliveryRunPostCode, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typDeliveryRunPostCode
                sSQL = " UPDATE [DeliveryRunPostCode] "
                sSQL &= " SET "
                sSQL &= "  [DeliveryRunID] = " & .DeliveryRunID
                sSQL &= ", [PostCode] = " & typConnection.dbcConnector.Str2SQL(.PostCode)
                sSQL &= ", [Suburb] = " & typConnection.dbcConnector.Str2SQL(.Suburb)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Filters on DeliveryRunID, so it removes every postcode of one run, not a single row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DeliveryRunPostCode(ByVal lDeliveryRunID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [DeliveryRunPostCode] "
            sSQL &= " WHERE "
            sSQL &= " [DeliveryRunID] = " & lDeliveryRunID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM and must include its own WHERE. An empty string
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_DeliveryRunPostCode(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= ", [PostCode] "
            sSQL &= ", [Suburb] "
            sSQL &= " FROM [DeliveryRunPostCode] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Replace-all save: after the delete, each entry in DeliveryRunPostCodes is inserted through
    ''' its own ExecTransaction call, and the loop stops at the first False. An empty list just
    ''' clears the run.
    ''' </summary>
    Public Shared Function SaveDeliveryRunPostCodes(ByVal typDeliveryRun As DBStructure.cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As Boolean

        Dim Result As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_DeliveryRunPostCode(typDeliveryRun.ID, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Result Then
                For Each typPostCode In typDeliveryRun.DeliveryRunPostCodes

                    ' The insert builder reads DeliveryRunID from the postcode, so the run's ID is
                    ' stamped here. This changes the caller's objects.
                    typPostCode.DeliveryRunID = typDeliveryRun.ID
                    sSQL = GetSQL_Insert_DeliveryRunPostCode(typPostCode, typConnection)
                    Result = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not Result Then Exit For

                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            ' Any exception makes the save report False, even if some statements had already run.
            Result = False
        End Try

        Return Result

    End Function
End Class
