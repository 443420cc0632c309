''' <summary>
''' Reads, writes and links the container rows of a creditor invoice, where each row ties one
''' invoice to one manifest and a container number. All members are Shared and hold no state; each
''' takes a clsConnectionVars and uses its dbcConnector to run SQL and its chlHandler to report
''' errors. The GetSQL_ functions only build statement text, and the other functions run that text
''' and map the results into cls_FMS_CreditorInvoiceContainer objects, a List or a DataView. Saving
''' replaces an invoice's whole container set by deleting it and then inserting each container
''' again. GetSQL_UpdateManifests then copies the invoice number and ID onto the manifests that are
''' linked at that moment.
''' </summary>
Public Class clsCreditorInvoiceContainer

    '*****************************************************Get FMS_CreditorInvoiceContainer*****************************************************
    Public Shared Function Populate_FMS_CreditorInvoiceContainer(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoiceContainer

        '-----------
        'Initialise
        '-----------
        Populate_FMS_CreditorInvoiceContainer = New cls_FMS_CreditorInvoiceContainer

        ' The result is created before the Try, so the caller always gets an object. If the
        ' dataset is empty, or an error is reported, its fields keep their defaults. A row index
        ' past the end of the table throws, and the Catch below handles it the same way.
        Try

            '-------------------------------
            'Does the dataset contain data 
            '-------------------------------
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Only the first table is read, at row lRow.
                ' GetCreditorInvoiceContainers_GenericList calls this once for each row index.
                Case Is = DBConnector.TrueFalseErrorType.False '(there is data)

                    With dtsDataset.Tables(0).Rows(lRow)
                        Populate_FMS_CreditorInvoiceContainer.ID = .Item("ID")
                        Populate_FMS_CreditorInvoiceContainer.CreditorInvoiceID = .Item("CreditorInvoiceID")
                        Populate_FMS_CreditorInvoiceContainer.ManifestID = .Item("ManifestID")
                        ' ToString turns a DBNull ContainerNo into an empty string. The three
                        ' numeric columns are assigned as they come.
                        Populate_FMS_CreditorInvoiceContainer.ContainerNo = .Item("ContainerNo").ToString

                    End With

                ' The error case reports the connector's stored exception instead of a thrown one,
                ' because DatasetIsEmpty signals failure through its return value.
                Case Is = DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try

    End Function


    '*****************************************************Insert FMS_CreditorInvoiceContainer*****************************************************
    Public Shared Function InsertFMS_CreditorInvoiceContainer(ByVal typFMS_CreditorInvoiceContainer As cls_FMS_CreditorInvoiceContainer, ByVal typConnection As clsConnectionVars) As Boolean

        '-----------
        'Initialise
        '-----------

        InsertFMS_CreditorInvoiceContainer = False

        ' Returns the result of ExecSQL directly, so False means the statement failed. That
        ' failure is reported before returning.
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FMS_CreditorInvoiceContainer(typFMS_CreditorInvoiceContainer, typConnection)

            InsertFMS_CreditorInvoiceContainer = typConnection.dbcConnector.ExecSQL(sSQL)

            ' When the SQL builder failed, sSQL holds the LogCriticalError statement, so a True
            ' here can still follow a logged build error.
            If InsertFMS_CreditorInvoiceContainer = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try


    End Function


    '*****************************************************Insert FMS_CreditorInvoiceContainer SQL*****************************************************
    Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceContainer(ByVal typFMS_CreditorInvoiceContainer As cls_FMS_CreditorInvoiceContainer, ByVal typConnection As clsConnectionVars) As String

        '-----------
        'Initialise
        '-----------

        GetSQL_Insert_FMS_CreditorInvoiceContainer = ""

        Try
            With typFMS_CreditorInvoiceContainer

                ' ID is not written, and only the three other fields are inserted. For
                ' CreditorInvoiceID 42 and ManifestID 7, the result reads INSERT INTO
                ' [FMS_CreditorInvoiceContainer] ( [CreditorInvoiceID] , [ManifestID] ,
                ' [ContainerNo] ) VALUES ( 42, 7, x ), where x is whatever Str2SQL returns for
                ' ContainerNo.
                GetSQL_Insert_FMS_CreditorInvoiceContainer = " INSERT INTO [FMS_CreditorInvoiceContainer] "

                GetSQL_Insert_FMS_CreditorInvoiceContainer += " ( "
                GetSQL_Insert_FMS_CreditorInvoiceContainer += "  [CreditorInvoiceID] "
                GetSQL_Insert_FMS_CreditorInvoiceContainer += ", [ManifestID] "
                GetSQL_Insert_FMS_CreditorInvoiceContainer += ", [ContainerNo] "
                GetSQL_Insert_FMS_CreditorInvoiceContainer += " ) "

                GetSQL_Insert_FMS_CreditorInvoiceContainer += " VALUES "

                GetSQL_Insert_FMS_CreditorInvoiceContainer += " ( "
                ' The two IDs are appended as bare numbers. ContainerNo is the only text value,
                ' and it goes through Str2SQL before being appended.
                GetSQL_Insert_FMS_CreditorInvoiceContainer += "  " & .CreditorInvoiceID
                GetSQL_Insert_FMS_CreditorInvoiceContainer += ", " & .ManifestID
                GetSQL_Insert_FMS_CreditorInvoiceContainer += ", " & typConnection.dbcConnector.Str2SQL(.ContainerNo)
                GetSQL_Insert_FMS_CreditorInvoiceContainer += " ) "


            End With

        Catch exError As Exception
            ' On failure the method returns an EXEC LogCriticalError statement that names this
            ' method, not an empty string. A caller that runs the returned text therefore runs
            ' that procedure instead.
            GetSQL_Insert_FMS_CreditorInvoiceContainer = ("EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'")
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try


    End Function


    '*****************************************************Delete FMS_CreditorInvoiceContainer SQL*****************************************************
    Public Shared Function GetSQL_Delete_FMS_CreditorInvoiceContainer(ByVal lCreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        '-----------
        'Initialise
        '-----------

        GetSQL_Delete_FMS_CreditorInvoiceContainer = ""

        Try

            ' Removes every container row of the invoice, not a single container. For
            ' lCreditorInvoiceID 42 the text reads DELETE [FMS_CreditorInvoiceContainer] WHERE
            ' [CreditorInvoiceID] = 42.
            GetSQL_Delete_FMS_CreditorInvoiceContainer = " DELETE [FMS_CreditorInvoiceContainer] "
            GetSQL_Delete_FMS_CreditorInvoiceContainer += " WHERE "
            GetSQL_Delete_FMS_CreditorInvoiceContainer += " [CreditorInvoiceID] = " & lCreditorInvoiceID

        Catch exError As Exception
            GetSQL_Delete_FMS_CreditorInvoiceContainer = ("EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'")
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try

    End Function


    '*****************************************************Get FMS_CreditorInvoiceContainer SQL*****************************************************
    Public Shared Function GetSQL_FMS_CreditorInvoiceContainer(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        '-----------
        'Initialise
        '-----------

        GetSQL_FMS_CreditorInvoiceContainer = ""

        Try

            ' The LEFT JOINs keep every container row even when no manifest, route or fleet
            ' matches. In that case the manifest, route and fleet columns come back as null.
            ' ManifestDate, RouteCode, FleetCode and InvoiceRef are aliases the readers of this
            ' result see in place of the source column names.
            GetSQL_FMS_CreditorInvoiceContainer = " SELECT "
            GetSQL_FMS_CreditorInvoiceContainer += "  [FMS_CreditorInvoiceContainer].[ID] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [FMS_CreditorInvoiceContainer].[CreditorInvoiceID] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [FMS_CreditorInvoiceContainer].[ManifestID] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [FMS_CreditorInvoiceContainer].[ContainerNo] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [TMS_Manifest].[ManifestNumber] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [TMS_Manifest].[DateEntered] AS [ManifestDate] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [RouteHeader].[Code] AS [RouteCode] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [FleetLink].[Code] AS [FleetCode] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [TMS_Manifest].[CarrierInvoiceRef] AS [InvoiceRef] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [TMS_Manifest].[CarrierCost] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [TMS_Manifest].[FromDepotID] "
            GetSQL_FMS_CreditorInvoiceContainer += ", [TMS_Manifest].[ToDepotID] "
            GetSQL_FMS_CreditorInvoiceContainer += " FROM [FMS_CreditorInvoiceContainer] "
            GetSQL_FMS_CreditorInvoiceContainer += " LEFT JOIN [TMS_Manifest] ON [TMS_Manifest].[ID] = [FMS_CreditorInvoiceContainer].[ManifestID] "
            GetSQL_FMS_CreditorInvoiceContainer += " LEFT JOIN [RouteHeader] ON [RouteHeader].[ID] = [TMS_Manifest].[RouteCodeID] "
            GetSQL_FMS_CreditorInvoiceContainer += " LEFT JOIN [FleetLink] ON [FleetLink].[ID] = [TMS_Manifest].[FleetID] "
            ' sCondition is appended straight after the last join, which ends in a space. With the
            ' default empty condition, every container row of every invoice is returned.
            GetSQL_FMS_CreditorInvoiceContainer += sCondition

        Catch exError As Exception
            GetSQL_FMS_CreditorInvoiceContainer = ("EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'")
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try

    End Function


    '*****************************************************Save CreditorInvoice Containers*****************************************************
    Public Shared Function SaveCreditorInvoiceContainers(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            ' Delete first and then re-insert, so the saved set always matches InvoiceContainers
            ' exactly, including removals. With an empty list the result is just the outcome of
            ' the delete.
            sSQL = GetSQL_Delete_FMS_CreditorInvoiceContainer(typCreditorInvoice.ID, typConnection)

            SaveCreditorInvoiceContainers = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' A failed delete returns False at once, so no inserts are attempted.
            If Not SaveCreditorInvoiceContainers Then
                Exit Function
            End If

            For iCount As Integer = 0 To typCreditorInvoice.InvoiceContainers.Count - 1
                ' Each container is stamped with the invoice's ID, which changes the caller's
                ' objects. This lets containers added before the invoice had an ID be saved
                ' correctly.
                typCreditorInvoice.InvoiceContainers(iCount).CreditorInvoiceID = typCreditorInvoice.ID
                sSQL = GetSQL_Insert_FMS_CreditorInvoiceContainer(typCreditorInvoice.InvoiceContainers(iCount), typConnection)
                ' Each insert goes through its own ExecTransaction call. The loop stops at the
                ' first one that returns False, and that False becomes the result. Failures here
                ' are not passed to Err_Handler; only thrown exceptions are.
                SaveCreditorInvoiceContainers = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not SaveCreditorInvoiceContainers Then
                    Exit For
                End If
            Next iCount

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
            SaveCreditorInvoiceContainers = False

        End Try

    End Function


    '*****************************************************Get CreditorInvoice Containers*****************************************************
    Public Shared Function GetCreditorInvoiceContainers(ByVal lCreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars) As DataView

        '-----------
        'Initialise
        '-----------
        GetCreditorInvoiceContainers = New DataView

        ' The result starts as an empty DataView, so an exception still returns a usable object,
        ' not Nothing.
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_CreditorInvoiceContainer(typConnection, "WHERE CreditorInvoiceID = " & lCreditorInvoiceID)

            GetCreditorInvoiceContainers = typConnection.dbcConnector.GetDataView(sSQL)

            ' A DataView with no Table is taken to mean the query failed, and the connector's
            ' stored error is reported. Only a view with a table gets its DataSet passed to
            ' gcmlFunction.SetDefault.
            If GetCreditorInvoiceContainers.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(GetCreditorInvoiceContainers.Table.DataSet)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try

    End Function


    '*****************************************************Get CreditorInvoice Containers Generic List*****************************************************
    Public Shared Function GetCreditorInvoiceContainers_GenericList(ByVal lCreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_FMS_CreditorInvoiceContainer)

        '-----------
        'Initialise
        '-----------
        GetCreditorInvoiceContainers_GenericList = New List(Of cls_FMS_CreditorInvoiceContainer)

        Try

            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            ' Rows are collected in typTemp and assigned to the result only at the end. An
            ' exception partway through therefore returns the empty list made at the start, not a
            ' partial one.
            Dim typTemp As New List(Of cls_FMS_CreditorInvoiceContainer)

            sSQL = GetSQL_FMS_CreditorInvoiceContainer(typConnection, "WHERE CreditorInvoiceID = " & lCreditorInvoiceID)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                ' Populate_FMS_CreditorInvoiceContainer is called once per row index. Each call
                ' checks the whole dataset again and maps the row at that index. An empty dataset
                ' yields an empty list.
                Case Is = DBConnector.TrueFalseErrorType.False '(there is data)

                    For iCount As Integer = 0 To dtsTemp.Tables(0).Rows.Count - 1
                        typTemp.Add(Populate_FMS_CreditorInvoiceContainer(dtsTemp, typConnection, iCount))
                    Next iCount

                ' A failed query is reported, and the empty typTemp is still returned after this.
                Case Is = DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            GetCreditorInvoiceContainers_GenericList = typTemp

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try

    End Function


    '*****************************************************Get Manifest Update SQL*****************************************************
    Public Shared Function GetSQL_UpdateManifests(ByVal lCreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        '-----------
        'Initialise
        '-----------

        GetSQL_UpdateManifests = ""

        Try

            ' Uses UPDATE with FROM and joins, so each manifest reached through a container row of
            ' this invoice gets the invoice's InvoiceNo and ID. The INNER JOINs skip container
            ' rows whose manifest or invoice row is not found. Because it reads the container
            ' table as it stands, it reflects the set saved by SaveCreditorInvoiceContainers only
            ' if it runs after that save.
            GetSQL_UpdateManifests = " UPDATE TMS_Manifest "
            GetSQL_UpdateManifests += "   SET CarrierInvoiceRef = FMS_CreditorInvoice.InvoiceNo "
            GetSQL_UpdateManifests += "      , CarrierInvoiceID = FMS_CreditorInvoice.ID "
            GetSQL_UpdateManifests += " FROM FMS_CreditorInvoiceContainer "
            GetSQL_UpdateManifests += " INNER JOIN FMS_CreditorInvoice ON FMS_CreditorInvoice.ID = FMS_CreditorInvoiceContainer.CreditorInvoiceID "
            GetSQL_UpdateManifests += " INNER JOIN TMS_Manifest ON TMS_Manifest.ID = FMS_CreditorInvoiceContainer.ManifestID "
            ' Only manifests that are linked to lCreditorInvoiceID when this runs are changed. For
            ' example, if invoice 42 has container rows for manifests 7 and 9, only those two
            ' manifests are updated.
            GetSQL_UpdateManifests += " WHERE FMS_CreditorInvoiceContainer.CreditorInvoiceID = " & lCreditorInvoiceID

        Catch exError As Exception
            GetSQL_UpdateManifests = ("EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'")
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
