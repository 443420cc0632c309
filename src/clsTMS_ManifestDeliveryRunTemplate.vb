''' <summary>
''' Reads and writes the rows that link a manifest to its delivery runs in the
''' TMS_ManifestDeliveryRunTemplate table, building each SQL statement as a string and passing it to
''' the connector held in typConnection. The GetSQL_ builders only produce text, while the other
''' methods run that text and report failures through typConnection.chlHandler instead of throwing.
''' Reading goes from GetDeliveryRuns to the select builder and then to Populate for each row of the
''' returned view. Saving replaces a manifest's whole set of links: every row for the manifest ID is
''' deleted first, then one row is inserted for each entry in its DeliveryRuns list.
''' </summary>
Public Class clsTMS_ManifestDeliveryRunTemplate
    Public Shared Function Populate_TMS_ManifestDeliveryRunTemplate(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestDeliveryRun
        Dim typReturn As New cls_TMS_ManifestDeliveryRun

        Try
            ' A missing view or table is reported using the connector's last error, and the
            ' default object is still returned, so callers get an object with unset fields rather
            ' than Nothing.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            ' An iRow at or past the end of the view is skipped silently, which also yields an
            ' object with default fields.
            If dtvLines.Count > iRow Then
                With dtvLines(iRow)
                    ' Each column is converted implicitly to the property type; a value that
                    ' cannot convert goes to the Catch, leaving any fields assigned before it
                    ' already set.
                    typReturn.ID = .Item("ID")
                    typReturn.ManifestID = .Item("ManifestID")
                    typReturn.DeliveryRunID = .Item("DeliveryRunID")
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    Public Shared Function UpdateTMS_ManifestDeliveryRunTemplate(ByVal typTMS_ManifestDeliveryRunTemplate As cls_TMS_ManifestDeliveryRun, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateTMS_ManifestDeliveryRunTemplate = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_ManifestDeliveryRunTemplate(typTMS_ManifestDeliveryRunTemplate, typConnection)
            ' If the builder failed, sSQL holds the LogCriticalError call, so the statement
            ' executed here is that call rather than the update.
            UpdateTMS_ManifestDeliveryRunTemplate = typConnection.dbcConnector.ExecSQL(sSQL)

            ' On failure the connector's stored exception is passed to the handler, because no
            ' .NET exception is raised for a failed statement.
            If UpdateTMS_ManifestDeliveryRunTemplate = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertTMS_ManifestDeliveryRunTemplate(ByVal typTMS_ManifestDeliveryRunTemplate As cls_TMS_ManifestDeliveryRun, ByVal typConnection As clsConnectionVars) As Boolean
        InsertTMS_ManifestDeliveryRunTemplate = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_ManifestDeliveryRunTemplate(typTMS_ManifestDeliveryRunTemplate, typConnection)
            ' The result is whatever ExecSQL reports; the insert builder's error text is executed
            ' in place of the insert if building failed.
            InsertTMS_ManifestDeliveryRunTemplate = typConnection.dbcConnector.ExecSQL(sSQL)

            If InsertTMS_ManifestDeliveryRunTemplate = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_TMS_ManifestDeliveryRunTemplate(ByVal typTMS_ManifestDeliveryRunTemplate As cls_TMS_ManifestDeliveryRun, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_ManifestDeliveryRunTemplate = ""

        Try
            With typTMS_ManifestDeliveryRunTemplate
                ' ID is left out of the column list, so only ManifestID and DeliveryRunID are
                ' written. For ManifestID 12 and DeliveryRunID 5 the text ends with VALUES ( 12, 5
                ' ).
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate = " INSERT INTO [TMS_ManifestDeliveryRunTemplate] "
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= " ( "
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= "  [ManifestID] "
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= ", [DeliveryRunID] "
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= " ) "
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= " VALUES "
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= " ( "
                ' Values are appended without quotes, so they go into the statement as bare
                ' numbers.
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= "  " & .ManifestID
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= ", " & .DeliveryRunID
                GetSQL_Insert_TMS_ManifestDeliveryRunTemplate &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a LogCriticalError call naming this method instead of
            ' an empty string, so executing the result still does something.
            GetSQL_Insert_TMS_ManifestDeliveryRunTemplate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Update_TMS_ManifestDeliveryRunTemplate(ByVal typTMS_ManifestDeliveryRunTemplate As cls_TMS_ManifestDeliveryRun, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_ManifestDeliveryRunTemplate = ""

        Try
            With typTMS_ManifestDeliveryRunTemplate
                ' For ID 7, ManifestID 12 and DeliveryRunID 5 this gives SET [ManifestID] = 12,
                ' [DeliveryRunID] = 5 WHERE [ID] = 7, which changes at most the rows with that ID.
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate = " UPDATE [TMS_ManifestDeliveryRunTemplate] "
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate &= " SET "
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate &= "  [ManifestID] = " & .ManifestID
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate &= ", [DeliveryRunID] = " & .DeliveryRunID
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate &= " WHERE "
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate &= " [ID] "
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate &= " = "
                GetSQL_Update_TMS_ManifestDeliveryRunTemplate &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_ManifestDeliveryRunTemplate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_TMS_ManifestDeliveryRunTemplate(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_ManifestDeliveryRunTemplate = ""

        Try
            ' The filter is on ManifestID, not ID, so this removes every delivery run link for the
            ' manifest at once.
            GetSQL_Delete_TMS_ManifestDeliveryRunTemplate = " DELETE [TMS_ManifestDeliveryRunTemplate] "
            GetSQL_Delete_TMS_ManifestDeliveryRunTemplate &= " WHERE "
            GetSQL_Delete_TMS_ManifestDeliveryRunTemplate &= " [ManifestID] = " & lManifestID
        Catch ex As Exception
            GetSQL_Delete_TMS_ManifestDeliveryRunTemplate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended straight after the FROM clause, so it must be a full clause such as
    ''' "WHERE ManifestID = 3". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestDeliveryRunTemplate(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_TMS_ManifestDeliveryRunTemplate = ""

        Try
            GetSQL_TMS_ManifestDeliveryRunTemplate = " SELECT "
            GetSQL_TMS_ManifestDeliveryRunTemplate &= "  [ID] "
            GetSQL_TMS_ManifestDeliveryRunTemplate &= ", [ManifestID] "
            GetSQL_TMS_ManifestDeliveryRunTemplate &= ", [DeliveryRunID] "
            GetSQL_TMS_ManifestDeliveryRunTemplate &= " FROM [TMS_ManifestDeliveryRunTemplate] "
            GetSQL_TMS_ManifestDeliveryRunTemplate &= sCondition
        Catch ex As Exception
            GetSQL_TMS_ManifestDeliveryRunTemplate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function SaveDeliveryRuns(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            ' The old links are cleared before inserting, so the stored set matches DeliveryRuns
            ' exactly; an empty list leaves the manifest with no rows.
            sSQL = GetSQL_Delete_TMS_ManifestDeliveryRunTemplate(typManifest.ID, typConnection)
            ' Each statement goes through its own ExecTransaction call, and a failure returns
            ' False at once, with no further statements run after it.
            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                Return False
            End If

            For Each typRun As cls_TMS_ManifestDeliveryRun In typManifest.DeliveryRuns
                ' The manifest's ID is written onto each run object in the caller's list before
                ' its insert is built, so the objects are changed even if a later step fails.
                typRun.ManifestID = typManifest.ID

                sSQL = GetSQL_Insert_TMS_ManifestDeliveryRunTemplate(typRun, typConnection)
                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Shared Function IsExist_DeliveryRun(ByVal lDeliveryRunID As Long, ByVal lExceptTemplateID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' An ID of 0 is treated as no run selected and never counts as a clash, so no query is
            ' made.
            If lDeliveryRunID = 0 Then Return False

            Dim sSQL As String = ""
            ' Rows owned by lExceptTemplateID are excluded. If run 5 is linked only to manifest
            ' 12, passing 12 finds nothing and returns False, while passing 9 finds the row and
            ' returns True.
            sSQL = GetSQL_TMS_ManifestDeliveryRunTemplate("WHERE DeliveryRunID = " & lDeliveryRunID & " AND [ManifestID] <> " & lExceptTemplateID, typConnection)

            Dim dtsClasses As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A result of 0 is taken as a row found, and 1 as no row. On -1 the error is reported
            ' and the method still answers True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsClasses)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case 0
                    Return True
                Case 1
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Any other result, or an exception, also ends here, so a failed check reads as the run
        ' already being in use.
        Return True
    End Function

    Public Shared Function GetDeliveryRuns(ByVal lManifestTemplateID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ManifestDeliveryRun)
        Dim lReturn As New List(Of cls_TMS_ManifestDeliveryRun)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_ManifestDeliveryRunTemplate("WHERE ManifestID = " & lManifestTemplateID, typConnection)
            Dim dtvLines As DataView = typConnection.dbcConnector.GetDataView(sSQL)

            ' When the query fails, the error is reported and an empty list is returned, so
            ' callers cannot tell a failure from a manifest with no runs by the result alone.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return lReturn
            End If

            ' Each row index is passed to Populate, which rebuilds one run object from that row.
            ' An exception partway through returns the runs gathered up to that point.
            For iRow As Integer = 0 To dtvLines.Count - 1
                lReturn.Add(Populate_TMS_ManifestDeliveryRunTemplate(dtvLines, iRow, typConnection))
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lReturn
    End Function
End Class
