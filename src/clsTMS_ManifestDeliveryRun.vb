''' <summary>
''' Maps rows of the TMS_ManifestDeliveryRun table (ID, ManifestID, DeliveryRunID) to
''' cls_TMS_ManifestDeliveryRun objects and builds the SQL text that selects, inserts, updates and
''' deletes them. The GetSQL functions only build strings. The Update and Insert wrappers pass those
''' strings to dbcConnector.ExecSQL, and SaveDeliveryRuns replaces a manifest's whole set of links:
''' it deletes by ManifestID, then inserts each entry of the manifest's DeliveryRuns. Failures go to
''' typConnection.chlHandler.Err_Handler instead of being thrown, so callers see them only as a
''' False result or an unfilled object.
''' </summary>
Public Class clsTMS_ManifestDeliveryRun

#Region "Populate Functions"
    ''' <summary>
    ''' Copies row iRow of the view, indexed in the view's own sort and filter order, into a new
    ''' object. If iRow is past the end (for example Count 3 and iRow 3), nothing is copied and the
    ''' object comes back with every field 0.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestDeliveryRun(ByVal dtvLines As DataView, _
                                           ByVal iRow As Integer, _
                                           ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestDeliveryRun
        Dim typTMS_ManifestDeliveryRun As New cls_TMS_ManifestDeliveryRun

        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                ' A missing view or table is reported with the connector's stored exception rather
                ' than a new one, and the unfilled object is still returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then
                With dtvLines(iRow)

                    ' Each column value is converted implicitly to Long, so a DBNull or
                    ' non-numeric value throws into the Catch. Fields assigned before that point
                    ' keep their values and later ones stay 0.
                    typTMS_ManifestDeliveryRun.ID = .Item("ID")
                    typTMS_ManifestDeliveryRun.ManifestID = .Item("ManifestID")
                    typTMS_ManifestDeliveryRun.DeliveryRunID = .Item("DeliveryRunID")

                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ManifestDeliveryRun
    End Function
#End Region

#Region "Update/Insert Functions"
    ''' <summary>
    ''' Runs the UPDATE keyed on the object's ID through ExecSQL and returns its result. It is False
    ''' both when ExecSQL fails, which is also reported with the connector's error, and when an
    ''' exception is caught.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestDeliveryRun(ByVal typTMS_ManifestDeliveryRun As cls_TMS_ManifestDeliveryRun, _
                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_TMS_ManifestDeliveryRun(typTMS_ManifestDeliveryRun, typConnection)

            blnResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Runs the INSERT through ExecSQL and returns its result. The object's ID is never sent and is
    ''' not refreshed afterwards, so the new row's key is left to the database.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestDeliveryRun(ByVal typTMS_ManifestDeliveryRun As cls_TMS_ManifestDeliveryRun, _
                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_TMS_ManifestDeliveryRun(typTMS_ManifestDeliveryRun, typConnection)

            blnResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function
#End Region

#Region "GetSQL Functions"
    Public Shared Function GetSQL_Insert_TMS_ManifestDeliveryRun(ByVal typTMS_ManifestDeliveryRun As cls_TMS_ManifestDeliveryRun, _
                        ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_ManifestDeliveryRun
                strSQL = " INSERT INTO [TMS_ManifestDeliveryRun] "
                strSQL += " ( "
                strSQL += "  [ManifestID] "
                strSQL += ", [DeliveryRunID] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' Values are concatenated as bare numbers: ManifestID 12 and DeliveryRunID 7 end
                ' the statement with VALUES ( 12, 7 ).
                strSQL += "  " & .ManifestID
                strSQL += ", " & .DeliveryRunID
                strSQL += " ) "

            End With

        Catch ex As Exception
            ' On an exception the returned text becomes a call to the LogCriticalError procedure
            ' carrying this method's name, so whoever executes the string runs that call instead
            ' of a half-built statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' For ID 5, ManifestID 12 and DeliveryRunID 7 this builds UPDATE [TMS_ManifestDeliveryRun] SET
    ''' [ManifestID] = 12, [DeliveryRunID] = 7 WHERE [ID] = 5. An ID of 0 matches only a row whose
    ''' ID is 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestDeliveryRun(ByVal typTMS_ManifestDeliveryRun As cls_TMS_ManifestDeliveryRun, _
                        ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_ManifestDeliveryRun
                strSQL = " UPDATE [TMS_ManifestDeliveryRun] "
                strSQL += " SET "
                strSQL += "  [ManifestID] = " & .ManifestID
                strSQL += ", [DeliveryRunID] = " & .DeliveryRunID
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes every link row of the manifest, not a single row. SaveDeliveryRuns runs this first
    ''' so that the reinserted list becomes the complete set.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestDeliveryRun(ByVal lManifestID As Long, _
                        ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [TMS_ManifestDeliveryRun] "
            strSQL += " WHERE "
            strSQL += " [ManifestID] = " & lManifestID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the table name with no space added, so it must begin
    ''' with one, as in " WHERE [ManifestID] = 12". An empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestDeliveryRun(ByVal sCondition As String, _
                        ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [ManifestID] "
            strSQL += ", [DeliveryRunID] "
            strSQL += " FROM [TMS_ManifestDeliveryRun] "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
#End Region

#Region "Save Functions"
    ''' <summary>
    ''' Replaces the manifest's delivery-run links. Each statement goes to its own ExecTransaction
    ''' call, and the method returns False at the first call that fails without issuing the
    ''' remaining statements. Such a False is not passed to Err_Handler; only exceptions are. An
    ''' empty DeliveryRuns list leaves the manifest with no rows.
    ''' </summary>
    Public Shared Function SaveDeliveryRuns(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Delete_TMS_ManifestDeliveryRun(typManifest.ID, typConnection)

            If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then
                Return False
            End If

            For Each typDeliveryRun As cls_TMS_ManifestDeliveryRun In typManifest.DeliveryRuns
                ' Stamps each entry with the manifest's ID so the row lands under this manifest
                ' whatever ManifestID it carried before. The caller's objects are changed in
                ' place.
                typDeliveryRun.ManifestID = typManifest.ID

                strSQL = GetSQL_Insert_TMS_ManifestDeliveryRun(typDeliveryRun, typConnection)

                If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then
                    Return False
                End If
            Next

            ' Reached only after the delete and every insert returned True.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
#End Region

End Class
