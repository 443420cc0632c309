' Loads, saves and deletes purchase order shipping rows by building SQL text and running it
' through the connector in clsConnectionVars. Reads go from GetPurchaseOrderShippingDetail to
' GetSQL_PurchaseOrderShippingDetail, then to the connector's GetDataSet, and finally to Populate,
' which copies one row into a cls_PurchaseOrderShippingDetail. Writes go from Insert, Update or
' Delete to the matching GetSQL_ builder, and the resulting statement is run in its own
' transaction that is either committed or rolled back. Every method catches its own exceptions and
' reports them to chlHandler.Err_Handler under its own name instead of rethrowing. Callers
' therefore see failure only as False, an unfilled object or a substituted statement.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection

Public Class clsPurchaseOrderShippingDetail

#Region " General "

#Region " Populate "
    ''' <summary>
    ''' Copies row iRow (default 0, the first row) of the dataset's first table into a new object.
    ''' The object is created before anything is read, so the caller always gets an instance back.
    ''' When DatasetIsEmpty answers True, no branch runs, and the caller gets the defaults with an
    ''' ID of 0.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderShippingDetail(dtsDataset As DataSet, _
                                    typConnection As clsConnectionVars, _
                                    Optional iRow As Integer = 0) As cls_PurchaseOrderShippingDetail
        Populate_PurchaseOrderShippingDetail = New cls_PurchaseOrderShippingDetail
        Try
            ' DatasetIsEmpty gives a three-way answer. Error is reported using the connector's
            ' stored exception, False means there is a row to read, and True falls through with
            ' nothing copied.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Numeric columns such as this one are assigned without an IsDBNull check.
                        ' A null here raises an exception, which is caught below, and every field
                        ' after it keeps its default value.
                        Populate_PurchaseOrderShippingDetail.ID = .Item("ID")
                        Populate_PurchaseOrderShippingDetail.ShipmentID = .Item("ShipmentID")
                        Populate_PurchaseOrderShippingDetail.PurchaseOrderID = .Item("PurchaseOrderID")
                        ' ToString turns a DBNull into an empty string, so text fields are never
                        ' Nothing after a load.
                        Populate_PurchaseOrderShippingDetail.VesselName = .Item("VesselName").ToString
                        ' Nullable date columns are guarded. When the column is null, the Date
                        ' field keeps its default value instead of throwing.
                        If Not IsDBNull(.Item("DespatchDate")) Then Populate_PurchaseOrderShippingDetail.DespatchDate = .Item("DespatchDate")
                        Populate_PurchaseOrderShippingDetail.DespatchPortID = .Item("DespatchPortID")
                        Populate_PurchaseOrderShippingDetail.ArrivalPortID = .Item("ArrivalPortID")
                        If Not IsDBNull(.Item("ETADate")) Then Populate_PurchaseOrderShippingDetail.ETADate = .Item("ETADate")
                        If Not IsDBNull(.Item("ArrivalDate")) Then Populate_PurchaseOrderShippingDetail.ArrivalDate = .Item("ArrivalDate")
                        Populate_PurchaseOrderShippingDetail.BillOfLadingNumber = .Item("BillOfLadingNumber").ToString
                        If Not IsDBNull(.Item("BillOfLadingDate")) Then Populate_PurchaseOrderShippingDetail.BillOfLadingDate = .Item("BillOfLadingDate")
                        If Not IsDBNull(.Item("CopyDocsReceived")) Then Populate_PurchaseOrderShippingDetail.CopyDocsReceived = .Item("CopyDocsReceived")
                        If Not IsDBNull(.Item("OriginalDocsReceived")) Then Populate_PurchaseOrderShippingDetail.OriginalDocsReceived = .Item("OriginalDocsReceived")
                        If Not IsDBNull(.Item("PassedOnDate")) Then Populate_PurchaseOrderShippingDetail.PassedOnDate = .Item("PassedOnDate")
                        Populate_PurchaseOrderShippingDetail.PassedOnNote = .Item("PassedOnNote").ToString
                        If Not IsDBNull(.Item("CustomerDeliveryDate")) Then Populate_PurchaseOrderShippingDetail.CustomerDeliveryDate = .Item("CustomerDeliveryDate")
                        If Not IsDBNull(.Item("EnteredDate")) Then Populate_PurchaseOrderShippingDetail.EnteredDate = .Item("EnteredDate")
                        Populate_PurchaseOrderShippingDetail.EnteredByID = .Item("EnteredByID")
                        If Not IsDBNull(.Item("LastUpdated")) Then Populate_PurchaseOrderShippingDetail.LastUpdated = .Item("LastUpdated")
                        Populate_PurchaseOrderShippingDetail.LastUpdatedByID = .Item("LastUpdatedByID")
                        Populate_PurchaseOrderShippingDetail.Active = .Item("Active")
                    End With
            End Select

        Catch ex As Exception
            ' Reports the failure and returns whatever fields were filled before the exception.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region " Update / Delete / Insert "

    '----------------------------------------------------------------------------------
    ' Name:		    UpdatePurchaseOrderShippingDetail
    ' Purpose:	    update cls_PurchaseOrderShippingDetail in to the database.
    '
    ' Accepts:	    cls_PurchaseOrderShippingDetail
    ' Returns:	    true/false
    '----------------------------------------------------------------------------------
    Public Shared Function UpdatePurchaseOrderShippingDetail(typPurchaseOrderShippingDetail As cls_PurchaseOrderShippingDetail, _
                                typConnection As clsConnectionVars) As Boolean
        ' The result starts as False, so any path that does not reach a successful commit reports
        ' failure.
        UpdatePurchaseOrderShippingDetail = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_PurchaseOrderShippingDetail(typPurchaseOrderShippingDetail, typConnection)

            ' The execution result becomes the return value, and a commit is attempted only when
            ' execution succeeded. A failed commit also turns the result to False.
            UpdatePurchaseOrderShippingDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdatePurchaseOrderShippingDetail Then
                UpdatePurchaseOrderShippingDetail = typConnection.dbcConnector.CommitTransaction()
            End If
            ' A single block handles both a failed execution and a failed commit. It rolls back,
            ' then reports the error the connector stored.
            If Not UpdatePurchaseOrderShippingDetail Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception raised anywhere after BeginTransaction still rolls back, so the
            ' transaction is not left open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '----------------------------------------------------------------------------------
    ' Name:		    DeletePurchaseOrderShippingDetail
    ' Purpose:	    delete cls_PurchaseOrderShippingDetail from the database.
    '
    ' Accepts:	    cls_PurchaseOrderShippingDetail
    ' Returns:	    true/false
    '----------------------------------------------------------------------------------
    Public Shared Function DeletePurchaseOrderShippingDetail(typPurchaseOrderShippingDetail As cls_PurchaseOrderShippingDetail, _
                                typConnection As clsConnectionVars) As Boolean
        ' Uses the same begin, execute, commit-or-rollback sequence as the update. The row is
        ' identified only by the object's ID.
        DeletePurchaseOrderShippingDetail = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Delete_PurchaseOrderShippingDetail(typPurchaseOrderShippingDetail, typConnection)

            DeletePurchaseOrderShippingDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
            If DeletePurchaseOrderShippingDetail Then
                DeletePurchaseOrderShippingDetail = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not DeletePurchaseOrderShippingDetail Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '----------------------------------------------------------------------------------
    ' Name:		    InsertPurchaseOrderShippingDetail
    ' Purpose:	    insert cls_PurchaseOrderShippingDetail into the database.
    '
    ' Accepts:	    cls_PurchaseOrderShippingDetail
    ' Returns:	    true/false
    '----------------------------------------------------------------------------------
    Public Shared Function InsertPurchaseOrderShippingDetail(typPurchaseOrderShippingDetail As cls_PurchaseOrderShippingDetail, _
                                typConnection As clsConnectionVars) As Boolean
        ' Uses the same transaction sequence as the update. The builder it calls also fills in the
        ' audit fields on the object passed in.
        InsertPurchaseOrderShippingDetail = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_PurchaseOrderShippingDetail(typPurchaseOrderShippingDetail, typConnection)

            InsertPurchaseOrderShippingDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertPurchaseOrderShippingDetail Then
                InsertPurchaseOrderShippingDetail = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertPurchaseOrderShippingDetail Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Only this method clears the connector's stored exception after reporting it. The
                ' update and delete paths leave it in place.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#End Region

#Region " SQL WHERE "

#Region " SQL Insert "
    ''' <summary>
    ''' Before building the text, this changes the object passed in. For example, with EnteredByID 0
    ''' and a current UserID of 7, EnteredByID becomes 7, EnteredDate becomes the local time and
    ''' LastUpdatedByID becomes 7. With EnteredByID already 12, it stays 12 and LastUpdatedByID is
    ''' overwritten with 12. ID is not in the column list, so this statement never sets it, and the
    ''' object's ID is not changed here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderShippingDetail(typPurchaseOrderShippingDetail As cls_PurchaseOrderShippingDetail, _
                                typConnection As clsConnectionVars) As String
        GetSQL_Insert_PurchaseOrderShippingDetail = ""
        Try
            With typPurchaseOrderShippingDetail
                If .EnteredByID = 0 Then
                    .EnteredByID = typConnection.chlHandler.UserID
                    .EnteredDate = Date.Now
                End If
                ' LastUpdatedByID is always copied from EnteredByID, so on insert both audit IDs
                ' hold the same value.
                .LastUpdatedByID = .EnteredByID

                ' Numeric fields are concatenated as they are, text is passed through Str2SQL, and
                ' dates through Date2SQL. EnteredDate and LastUpdated take getdate() from the
                ' server, so the EnteredDate set on the object above is not the value that gets
                ' stored. The column list and the value list must stay in the same order.
                GetSQL_Insert_PurchaseOrderShippingDetail = " INSERT INTO [PurchaseOrderShippingDetail] " & _
                                                " ( " & _
                                                "  [ShipmentID] " & _
                                                ", [PurchaseOrderID] " & _
                                                ", [VesselName] " & _
                                                ", [DespatchDate] " & _
                                                ", [DespatchPortID] " & _
                                                ", [ArrivalPortID] " & _
                                                ", [ETADate] " & _
                                                ", [ArrivalDate] " & _
                                                ", [BillOfLadingNumber] " & _
                                                ", [BillOfLadingDate] " & _
                                                ", [CopyDocsReceived] " & _
                                                ", [OriginalDocsReceived] " & _
                                                ", [PassedOnDate] " & _
                                                ", [PassedOnNote] " & _
                                                ", [CustomerDeliveryDate] " & _
                                                ", [EnteredDate] " & _
                                                ", [EnteredByID] " & _
                                                ", [LastUpdated] " & _
                                                ", [LastUpdatedByID] " & _
                                                ", [Active] " & _
                                                " ) " & _
                                                " VALUES " & _
                                                " ( " & _
                                                "  " & .ShipmentID & _
                                                ", " & .PurchaseOrderID & _
                                                ", " & typConnection.dbcConnector.Str2SQL(.VesselName) & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate) & _
                                                ", " & .DespatchPortID & _
                                                ", " & .ArrivalPortID & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.ETADate) & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.ArrivalDate) & _
                                                ", " & typConnection.dbcConnector.Str2SQL(.BillOfLadingNumber) & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.BillOfLadingDate) & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.CopyDocsReceived) & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.OriginalDocsReceived) & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.PassedOnDate) & _
                                                ", " & typConnection.dbcConnector.Str2SQL(.PassedOnNote) & _
                                                ", " & typConnection.dbcConnector.Date2SQL(.CustomerDeliveryDate) & _
                                                ", getdate() " & _
                                                ", " & .EnteredByID & _
                                                ", getdate() " & _
                                                ", " & .LastUpdatedByID & _
                                                ", " & .Active & _
                                                " ) "
            End With
        Catch ex As Exception
            ' On an exception, the builder returns a call to LogCriticalError carrying this
            ' method's name. The caller's transaction then executes that call instead of an
            ' insert.
            GetSQL_Insert_PurchaseOrderShippingDetail = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region " SQL Update/Delete "
    ''' <summary>
    ''' LastUpdatedByID is set to the current user only when it is 0. A nonzero value, such as one
    ''' that Populate loaded from the row, is written back unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderShippingDetail(typPurchaseOrderShippingDetail As cls_PurchaseOrderShippingDetail, _
                                typConnection As clsConnectionVars) As String
        GetSQL_Update_PurchaseOrderShippingDetail = ""
        Try
            With typPurchaseOrderShippingDetail
                If .LastUpdatedByID = 0 Then
                    .LastUpdatedByID = typConnection.chlHandler.UserID
                End If

                ' Unlike the insert, EnteredDate and EnteredByID are written from the object, so
                ' the object must still hold the values that were loaded. LastUpdated is set to
                ' server time. The WHERE clause matches on the object's ID, so an unsaved object
                ' with ID 0 targets the row with ID 0.
                GetSQL_Update_PurchaseOrderShippingDetail = " UPDATE [PurchaseOrderShippingDetail] " & _
                                                " SET " & _
                                                "  [ShipmentID] = " & .ShipmentID & _
                                                ", [PurchaseOrderID] = " & .PurchaseOrderID & _
                                                ", [VesselName] = " & typConnection.dbcConnector.Str2SQL(.VesselName) & _
                                                ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate) & _
                                                ", [DespatchPortID] = " & .DespatchPortID & _
                                                ", [ArrivalPortID] = " & .ArrivalPortID & _
                                                ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate) & _
                                                ", [ArrivalDate] = " & typConnection.dbcConnector.Date2SQL(.ArrivalDate) & _
                                                ", [BillOfLadingNumber] = " & typConnection.dbcConnector.Str2SQL(.BillOfLadingNumber) & _
                                                ", [BillOfLadingDate] = " & typConnection.dbcConnector.Date2SQL(.BillOfLadingDate) & _
                                                ", [CopyDocsReceived] = " & typConnection.dbcConnector.Date2SQL(.CopyDocsReceived) & _
                                                ", [OriginalDocsReceived] = " & typConnection.dbcConnector.Date2SQL(.OriginalDocsReceived) & _
                                                ", [PassedOnDate] = " & typConnection.dbcConnector.Date2SQL(.PassedOnDate) & _
                                                ", [PassedOnNote] = " & typConnection.dbcConnector.Str2SQL(.PassedOnNote) & _
                                                ", [CustomerDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.CustomerDeliveryDate) & _
                                                ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate) & _
                                                ", [EnteredByID] = " & .EnteredByID & _
                                                ", [LastUpdated] = getdate() " & _
                                                ", [LastUpdatedByID] = " & .LastUpdatedByID & _
                                                ", [Active] = " & .Active & _
                                                " WHERE " & _
                                                " [ID] " & _
                                                " = " & _
                                                .ID
            End With
        Catch ex As Exception
            ' Returns the same LogCriticalError call as the insert builder, so the transaction
            ' runs it instead of the update.
            GetSQL_Update_PurchaseOrderShippingDetail = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a delete matching only on ID. The other fields of the object are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderShippingDetail(typPurchaseOrderShippingDetail As cls_PurchaseOrderShippingDetail, _
                                typConnection As clsConnectionVars) As String
        GetSQL_Delete_PurchaseOrderShippingDetail = ""
        Try
            GetSQL_Delete_PurchaseOrderShippingDetail = " DELETE [PurchaseOrderShippingDetail] " & _
                                                " WHERE " & _
                                                " [ID] = " & typPurchaseOrderShippingDetail.ID
        Catch ex As Exception
            GetSQL_Delete_PurchaseOrderShippingDetail = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region " SQL SELECT "
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, which already ends with a space. The
    ''' condition therefore has to carry its own WHERE or ORDER BY keyword, and an empty string
    ''' selects every row. Populate reads columns by name, so the names here must match the ones
    ''' Populate uses, though their order does not matter.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderShippingDetail(typConnection As clsConnectionVars, _
                                Optional sCondition As String = "") As String
        GetSQL_PurchaseOrderShippingDetail = ""
        Try
            GetSQL_PurchaseOrderShippingDetail = " SELECT " & _
                                        "  [ID] " & _
                                        ", [ShipmentID] " & _
                                        ", [PurchaseOrderID] " & _
                                        ", [VesselName] " & _
                                        ", [DespatchDate] " & _
                                        ", [DespatchPortID] " & _
                                        ", [ArrivalPortID] " & _
                                        ", [ETADate] " & _
                                        ", [ArrivalDate] " & _
                                        ", [BillOfLadingNumber] " & _
                                        ", [BillOfLadingDate] " & _
                                        ", [CopyDocsReceived] " & _
                                        ", [OriginalDocsReceived] " & _
                                        ", [PassedOnDate] " & _
                                        ", [PassedOnNote] " & _
                                        ", [CustomerDeliveryDate] " & _
                                        ", [EnteredDate] " & _
                                        ", [EnteredByID] " & _
                                        ", [LastUpdated] " & _
                                        ", [LastUpdatedByID] " & _
                                        ", [Active] " & _
                                        " FROM [PurchaseOrderShippingDetail] " & _
                                        sCondition
        Catch ex As Exception
            GetSQL_PurchaseOrderShippingDetail = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overload resolution picks this version for a Long argument. It turns the ID into a search
    ''' clause; for example, 42 becomes " WHERE [ID] = 42", which is passed to the string overload.
    ''' </summary>
    Public Shared Function GetPurchaseOrderShippingDetail(lPurchaseOrderShippingDetailID As Long, _
                                typConnection As clsConnectionVars) As cls_PurchaseOrderShippingDetail
        GetPurchaseOrderShippingDetail = New cls_PurchaseOrderShippingDetail
        Try
            GetPurchaseOrderShippingDetail = GetPurchaseOrderShippingDetail(" WHERE [ID] = " & lPurchaseOrderShippingDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the selection and fills only the first returned row. When several rows match the
    ''' clause, the rest are ignored, and when none match, an object with ID 0 comes back.
    ''' </summary>
    Public Shared Function GetPurchaseOrderShippingDetail(sSearchClause As String, _
                                typConnection As clsConnectionVars) As cls_PurchaseOrderShippingDetail
        GetPurchaseOrderShippingDetail = New cls_PurchaseOrderShippingDetail
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PurchaseOrderShippingDetail(typConnection, sSearchClause)

            GetPurchaseOrderShippingDetail = Populate_PurchaseOrderShippingDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#End Region

End Class
