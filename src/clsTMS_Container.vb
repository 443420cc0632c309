' Maps rows of the TMS_Container table onto cls_TMS_Container objects and builds and runs the SQL
' that reads, inserts, updates and deletes them, keeping TMS_ContainerTracking in step. A read
' goes GetTMS_Container, then GetSQL_TMS_Container, then Populate_TMS_Container, then
' AddDepotAndSenderReceiverToContainer, which fills _DepotID and _SenderReceiverID from the latest
' tracking record. Writes assemble SQL text through the GetSQL_* builders and run it on the
' dbcConnector carried in typConnection; the insert runs inside a transaction and also adds a
' first tracking row. Exceptions are caught and passed to chlHandler.Err_Handler, and the method
' then returns False, a fallback string or a default object. GetDetails serves the iGetDetails
' lookup of a single container by ID, number or description.
Imports CentralHandlerLibrary
Imports System.Reflection
Imports AdvancedTextBox

''' <summary>
''' Every member except GetDetails is Shared, and the class keeps no fields, so all state travels in
''' the cls_TMS_Container and clsConnectionVars arguments.
''' </summary>
Public Class clsTMS_Container
    Implements iGetDetails


    ''' <summary>
    ''' Reads row lRow of the first table only, defaulting to the first row; lRow goes through CInt,
    ''' so a value beyond Int32 range throws and ends in the Catch with a blank object returned.
    ''' </summary>
    Public Shared Function Populate_TMS_Container(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Container

        Dim typTMS_Container As New cls_TMS_Container


        Try

            ' DatasetIsEmpty gives a three-way answer; on True the new object is returned
            ' untouched, and callers such as IsExist_Container detect that by testing ID > 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typTMS_Container.ID = .Item("ID")
                        typTMS_Container.ContainerNo = .Item("ContainerNo").ToString
                        typTMS_Container.Description = .Item("Description").ToString
                        typTMS_Container.ContainerTypeID = .Item("ContainerTypeID")
                        typTMS_Container.Active = .Item("Active")
                        ' Only the two date columns are checked for DBNull; a NULL in any other
                        ' column fails its assignment and drops to the Catch, leaving the fields
                        ' set so far in place.
                        If Not (IsDBNull(.Item("CreatedDate"))) Then typTMS_Container.CreatedDate = .Item("CreatedDate")
                        If Not (IsDBNull(.Item("LastUpdated"))) Then typTMS_Container.LastUpdated = .Item("LastUpdated")
                        typTMS_Container.CreatedBy = .Item("CreatedBy")
                        typTMS_Container.LastUpdatedBy = .Item("LastUpdatedBy")
                        typTMS_Container.ConsignmentID = .Item("ConsignmentID")
                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select


        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try


        Return typTMS_Container

    End Function


    ''' <summary>
    ''' Sends the container UPDATE and the tracking UPDATE as one batch in a single ExecSQL call,
    ''' with no transaction of its own. An empty ContainerNo makes the builder return an empty
    ''' string, so this returns False before any SQL runs; the builder has already reported the
    ''' error.
    ''' </summary>
    Public Shared Function UpdateTMS_Container(typTMS_Container As cls_TMS_Container, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim sSQL As String
            sSQL = ""
            sSQL = GetSQL_Update_TMS_Container(typTMS_Container, typConnection)
            If sSQL = "" Then Return bolReturn
            ' Rewrites the depot and sender/receiver on the container's tracking rows, so _DepotID
            ' and _SenderReceiverID must hold the intended values before the call. If the builder
            ' throws, its LogCriticalError statement is appended and executed in their place.
            sSQL += vbNewLine & GetSQLUpdateContainerTrackingToNewSenderReceiverOrDepot(typTMS_Container, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not (bolReturn) Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolReturn

    End Function

    ''' <summary>
    ''' Steps run in order: begin the transaction, insert the container, read the new identity into
    ''' ID, insert the first tracking row, then commit. A False result at any step skips the later
    ''' steps and reaches the rollback. On success the caller's object carries its new database ID.
    ''' </summary>
    Public Shared Function InsertTMS_Container(typTMS_Container As cls_TMS_Container, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim sSQL As String
            sSQL = ""
            bolReturn = typConnection.dbcConnector.BeginTransaction
            If bolReturn Then
                sSQL = GetSQL_Insert_TMS_Container(typTMS_Container, typConnection) & vbNewLine
                ' The builder returns an empty string for an empty ContainerNo, and the appended
                ' vbNewLine is why the check trims before comparing.
                If sSQL.Trim = "" Then bolReturn = False Else bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Identity is read straight after the container insert so that it refers to that row;
            ' the tracking row built next depends on this ID.
            If bolReturn Then typTMS_Container.ID = typConnection.dbcConnector.Identity

            If bolReturn Then

                Dim typContainerTracking As New cls_TMS_ContainerTracking
                typContainerTracking.ContainerID = typTMS_Container.ID
                typContainerTracking.DepotID = typTMS_Container._DepotID
                typContainerTracking.SenderReceiverID = typTMS_Container._SenderReceiverID
                ' The tracking status is read from the CONTAINER_TRACKING_STATUS parameter set
                ' (argument 3, NumField1), so the stored status depends on that configuration
                ' rather than on this code.
                typContainerTracking.StatusID = clsParamVar.GetID(typConnection, "CONTAINER_TRACKING_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
                typContainerTracking.ArrivedDate = Now

                sSQL = clsTMS_ContainerTracking.GetSQL_Insert_TMS_ContainerTracking(typContainerTracking, typConnection)
                bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            End If

            If bolReturn Then
                bolReturn = typConnection.dbcConnector.CommitTransaction
            End If

            ' Reached whenever any step returned False, including a failed BeginTransaction, so
            ' the rollback and the report both happen for every failure path.
            If Not (bolReturn) Then

                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As System.Exception
            ' The exception path also rolls back, so a throw after BeginTransaction does not leave
            ' the transaction open here.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolReturn

    End Function


    ''' <summary>
    ''' Filters on ContainerID alone, so every tracking row of the container gets the new depot and
    ''' sender/receiver. With DepotID 4, SenderReceiverID 7 and ID 12 it yields, spaces aside,
    ''' "UPDATE TMS_ContainerTracking SET DepotID = 4, SenderReceiverID = 7 WHERE ContainerID = 12".
    ''' </summary>
    Public Shared Function GetSQLUpdateContainerTrackingToNewSenderReceiverOrDepot(typTMS_Container As cls_TMS_Container, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typTMS_Container
                sSQL += "UPDATE  "
                sSQL += " TMS_ContainerTracking"
                sSQL += " SET "
                sSQL += " DepotID = " & ._DepotID
                sSQL += ", SenderReceiverID = " & ._SenderReceiverID
                sSQL += " WHERE "
                sSQL += "ContainerID = " & typTMS_Container.ID
            End With


        Catch ex As System.Exception

            ' On failure the text becomes a call to the LogCriticalError procedure instead of an
            ' empty string, so a caller that runs the batch records the failure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' ID is left out of the column list so the database assigns it, and InsertTMS_Container reads
    ''' it back through Identity. Both dates come from the server's getdate(), and both user columns
    ''' take the current UserID. Text values pass through Str2SQL, while numeric fields are
    ''' concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Container(typTMS_Container As cls_TMS_Container, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typTMS_Container

                ' The colon puts the report and the Return on the same If line, so an empty number
                ' returns the empty string without building any SQL.
                If .ContainerNo = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ContainerNo] cannot be empty.", MsgBoxStyle.Critical) : Return sSQL

                sSQL += " INSERT INTO [TMS_Container] "
                sSQL += " ( "
                sSQL += "  [ContainerNo] "
                sSQL += ", [Description] "
                sSQL += ", [ContainerTypeID] "
                sSQL += ", [Active] "
                sSQL += ", [CreatedDate] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [CreatedBy] "
                sSQL += ", [LastUpdatedBy] "
                sSQL += ", [ConsignmentID]"
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.ContainerNo)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & .ContainerTypeID
                sSQL += ", " & .Active
                sSQL += ", getdate() "
                sSQL += ", getdate() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", " & .ConsignmentID
                sSQL += " ) "

            End With

        Catch ex As System.Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Leaves CreatedDate and CreatedBy untouched and stamps LastUpdated and LastUpdatedBy. The
    ''' WHERE uses .ID, so an ID that matches no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Container(typTMS_Container As cls_TMS_Container, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String
        sSQL = ""

        Try

            With typTMS_Container

                If .ContainerNo = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ContainerNo] cannot be empty.", MsgBoxStyle.Critical) : Return sSQL


                sSQL = " UPDATE [TMS_Container] "
                sSQL += " SET "
                sSQL += "  [ContainerNo] = " & typConnection.dbcConnector.Str2SQL(.ContainerNo)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [ContainerTypeID] = " & .ContainerTypeID
                sSQL += ", [Active] = " & .Active
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [LastUpdatedBy] = " & typConnection.chlHandler.UserID
                sSQL += ", ConsignmentID = " & .ConsignmentID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID


            End With



        Catch ex As System.Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes only the container row by ID; tracking rows are not touched by this text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_Container(typTMS_Container As cls_TMS_Container, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [TMS_Container] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_Container.ID

        Catch ex As System.Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must start with a space and arrive already
    ''' quoted, for example " WHERE [ID] = 5"; an empty condition selects every container.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Container(sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String
        sSQL = ""

        Try


            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ContainerNo] "
            sSQL += ", [Description] "
            sSQL += ", [ContainerTypeID] "
            sSQL += ", [Active] "
            sSQL += ", [CreatedDate] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [CreatedBy] "
            sSQL += ", [LastUpdatedBy] "
            sSQL += ", [ConsignmentID]"
            sSQL += " FROM [TMS_Container] "

            sSQL += sCondition

        Catch ex As System.Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets the consignment on the container row and on the tracking rows that match both the
    ''' manifest and the container, in one ExecSQL batch with no transaction. A False result from
    ''' ExecSQL is returned without a report from this method.
    ''' </summary>
    Public Shared Function ConfirmConsignmentWithContainer(ByVal lContainerID As Long, ByVal lConsignmentID As Long, ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQLUpdateContainerToConsignment(lContainerID, lConsignmentID, typConnection)
            ' No separator is added here; the tracking statement starts with a space, which keeps
            ' it apart from the container UPDATE that precedes it.
            sSQL += GetSQLUpdateConsignmentIDToContainerTracking(lManifestID, lContainerID, lConsignmentID, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function

    ''' <summary>
    ''' Builds the result through the function-name variable; the trailing vbNewLine lets further
    ''' statements be appended after it.
    ''' </summary>
    Public Shared Function GetSQLUpdateConsignmentIDToContainerTracking(ByVal lManifestID As Long, ByVal lContainerID As Long, ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQLUpdateConsignmentIDToContainerTracking = ""

        Try

            GetSQLUpdateConsignmentIDToContainerTracking = GetSQLUpdateConsignmentIDToContainerTracking & " UPDATE TMS_ContainerTracking SET ConsignmentID = " & lConsignmentID
            GetSQLUpdateConsignmentIDToContainerTracking = GetSQLUpdateConsignmentIDToContainerTracking & " WHERE ManifestID = " & lManifestID
            GetSQLUpdateConsignmentIDToContainerTracking = GetSQLUpdateConsignmentIDToContainerTracking & " AND ContainerID = " & lContainerID & vbNewLine

        Catch ex As System.Exception
            GetSQLUpdateConsignmentIDToContainerTracking = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' An exception leaves the result at its initial empty string, since the Catch does not
    ''' reassign it.
    ''' </summary>
    Private Shared Function GetSQLUpdateContainerToConsignment(ByVal lContainerID As Long, ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQLUpdateContainerToConsignment = ""

        Try

            GetSQLUpdateContainerToConsignment = "UPDATE TMS_CONTAINER SET CONSIGNMENTID = " & lConsignmentID & " WHERE ID = " & lContainerID

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' lExceptID lets an edit skip the container's own row: renaming container 12 to ABC checks
    ''' ContainerNo = 'ABC' AND ID &lt;&gt; 12. The default of 0 excludes no row with a nonzero ID.
    ''' Because the full GetTMS_Container path is used, the tracking lookup also runs for the match.
    ''' </summary>
    Public Shared Function IsExist_Container(ByVal sContainerNo As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        Dim bolReturn As Boolean = False

        Try

            If GetTMS_Container(" WHERE [ContainerNo] = " & typConnection.dbcConnector.Str2SQL(sContainerNo) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then

                bolReturn = True

            End If


        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try


        Return bolReturn

    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and goes through the search-clause overload, so depot and
    ''' sender/receiver are filled too.
    ''' </summary>
    Public Shared Function GetTMS_Container(ByVal lTMS_ContainerID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_Container

        Dim typTMS_Container As New cls_TMS_Container

        Try

            typTMS_Container = GetTMS_Container(" WHERE [ID] = " & lTMS_ContainerID, typConnection)

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_Container

    End Function

    ''' <summary>
    ''' Only the first returned row is mapped. The tracking lookup runs even when no row is found,
    ''' and then it uses the blank object's ID.
    ''' </summary>
    Public Shared Function GetTMS_Container(sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_Container

        Dim sSQL As String = ""
        Dim typTMS_Container As New cls_TMS_Container

        Try

            sSQL = GetSQL_TMS_Container(sSearchClause, typConnection)
            typTMS_Container = Populate_TMS_Container(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            AddDepotAndSenderReceiverToContainer(typTMS_Container, typConnection)

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_Container

    End Function

    ''' <summary>
    ''' Takes the first row of the latest-tracking query and sets both helper fields to 0 when no
    ''' row comes back or an error occurs, so they are never left unset by this method.
    ''' </summary>
    Private Shared Sub AddDepotAndSenderReceiverToContainer(ByVal typTMS_Container As cls_TMS_Container, ByVal typConnection As clsConnectionVars)

        Try

            Dim sSQL As String = clsTMS_ContainerTracking.GetSQLLatestTrackingRecordForContainer(typTMS_Container.ID, typConnection)
            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If (dsDataset.Tables(0).Rows.Count > 0) Then

                With dsDataset.Tables(0).Rows(0)
                    typTMS_Container._SenderReceiverID = .Item("SenderReceiverID")
                    typTMS_Container._DepotID = .Item("DepotID")
                End With

            Else
                typTMS_Container._SenderReceiverID = 0
                typTMS_Container._DepotID = 0
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typTMS_Container._DepotID = 0
            typTMS_Container._SenderReceiverID = 0
        End Try

    End Sub

#Region "Implemented Interfaces"

    ''' <summary>
    ''' An ID search reads the exact row. Code and description searches return True only when
    ''' exactly one row matches, and only then fill all three ByRef outputs.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sContainerNo As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Try

            Dim sSQL As String
            sSQL = ""

            ' Wrapping the query in TOP 2 fetches just enough rows to tell a single match from
            ' several.
            If eSearch <> eSearchField.ID Then
                sSQL += " SELECT TOP 2 * FROM ("
            End If

            sSQL += " SELECT "
            sSQL += "  [TMS_Container].[ID] "
            sSQL += "  ,[TMS_Container].[ContainerNo] "
            sSQL += "  ,[TMS_Container].[Description] "
            sSQL += " FROM [TMS_Container] "

            If eSearch = eSearchField.ID Then
                sSQL += " WHERE [TMS_Container].[ID] = " & lID
            Else
                sSQL += " ) As [TMS_Container] "
                sSQL += " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL += " ContainerNo = " & chlHandler.DatabaseObject.Str2SQL(sContainerNo)

                    Case eSearchField.Description
                        sSQL += " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                End Select

            End If

            Dim dsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False


                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows mean the code or description is ambiguous, so False is returned and
                    ' the ByRef outputs keep their incoming values.
                    If dsData.Tables(0).Rows.Count > 1 Then Return False
                    ' A NULL in any of these columns fails the assignment and ends in the Catch,
                    ' which makes the method return False.
                    sContainerNo = dsData.Tables(0).Rows(0).Item("ContainerNo")
                    sDescription = dsData.Tables(0).Rows(0).Item("Description")
                    lID = dsData.Tables(0).Rows(0).Item("ID")

                    Return True

            End Select

        Catch ex As System.Exception
            ' This path reports with Exclamation, while the other methods use Critical.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)

        End Try
        Return False

    End Function


#End Region

    ''' <summary>
    ''' Changes only the container row's ConsignmentID; unlike ConfirmConsignmentWithContainer, it
    ''' leaves the tracking rows as they are.
    ''' </summary>
    Public Shared Function UpdateConsignmentToContainer(ByVal lContainerID As Long, ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim sSQL As String = GetSQLUpdateContainerToConsignment(lContainerID, lConsignmentID, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            bolReturn = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function


End Class
