' Builds and runs SQL for the TMS_ConsignmentPlanning table, maps its rows onto
' cls_TMS_ConsignmentPlanning objects, and splits a consignment into one TMS_CNItemLine per item
' or pallet. The GetSQL_ builders only return text. The Insert and Update wrappers pass that text
' to typConnection.dbcConnector.ExecSQL, while the readers send SELECT text through GetDataSet
' into Populate_TMS_ConsignmentPlanning. SplitConsignment inserts the item lines, then
' SplitTrackingRecords copies planning and manifest rows onto each item line and deletes the
' consignment-level rows with CNItemLineID = 0, all inside one transaction owned by either the
' caller or SplitConsignment. ProcessSplitRecords regroups split rows in a DataView into location
' header rows with linked child rows. Each method catches its own exceptions, reports them through
' typConnection.chlHandler and returns a default value.
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Reflection
Imports Newtonsoft.Json
Imports ManageParameters

''' <summary>
''' Every member is Shared, so the class keeps no state between calls. Each call carries a
''' clsConnectionVars whose dbcConnector runs SQL and holds any open transaction, and whose
''' chlHandler reports errors and messages.
''' </summary>
Public Class clsConsignmentPlanning


#Region "Populate From DataSet"

    'Populates object from dataset
    Public Shared Function Populate_TMS_ConsignmentPlanning(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ConsignmentPlanning

        ' This object is created up front and returned on every path. An empty dataset, an error
        ' or an lRow past the last row therefore yields a new object with only its constructor
        ' defaults, or a partly filled one if a column assignment fails, and callers cannot tell
        ' these cases apart from the result alone.
        Dim typTMS_ConsignmentPlanning As New cls_TMS_ConsignmentPlanning

        Try
            ' DatasetIsEmpty gives -1 on error, 1 when there are no rows and 0 when there is data.
            ' On -1, Exit Try jumps straight to the Return. An lRow past the last row throws
            ' inside the With block, and the Catch reports it.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    'Error occurred
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case 1
                    'No data exists
                Case 0
                    'Data exists
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' Only LastMovementDate and ActualArrivalTime are tested for DBNull. The
                        ' other columns are copied as read, so a conversion failure stops filling
                        ' at that column, the Catch reports it, and the partly filled object is
                        ' still returned.
                        typTMS_ConsignmentPlanning.ID = .Item("ID")
                        typTMS_ConsignmentPlanning.ConsignmentID = .Item("ConsignmentID")
                        typTMS_ConsignmentPlanning.StatusID = .Item("StatusID")
                        typTMS_ConsignmentPlanning.LocationReferenceTypeID = .Item("LocationReferenceTypeID")
                        typTMS_ConsignmentPlanning.LocationReferenceID = .Item("LocationReferenceID")
                        typTMS_ConsignmentPlanning.InProposedFlag = .Item("InProposedFlag")
                        typTMS_ConsignmentPlanning.OutProposedFlag = .Item("OutProposedFlag")
                        typTMS_ConsignmentPlanning.InActualFlag = .Item("InActualFlag")
                        typTMS_ConsignmentPlanning.OutActualFlag = .Item("OutActualFlag")
                        ' A null date leaves the property at whatever value the new object already
                        ' holds.
                        If Not IsDBNull(.Item("LastMovementDate")) Then typTMS_ConsignmentPlanning.LastMovementDate = .Item("LastMovementDate")
                        typTMS_ConsignmentPlanning.CNItemLineID = .Item("CNItemLineID")
                        If Not IsDBNull(.Item("ActualArrivalTime")) Then typTMS_ConsignmentPlanning.ActualArrivalTime = .Item("ActualArrivalTime")

                    End With
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentPlanning

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Writes back every column of the row whose ID matches the object. LastMovementDate is
    ''' refreshed because the optional bDoNotUpdateMovementDate is left at False. Returns False when
    ''' ExecSQL fails, after reporting the connector's error, and also when the statement builder
    ''' throws.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_ConsignmentPlanning(typTMS_ConsignmentPlanning, typConnection)
            ' Uses ExecSQL, whereas the split code below sends its statements through
            ' ExecTransaction.
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Follows the same pattern as the update. The INSERT text comes from
    ''' GetSQL_Insert_TMS_ConsignmentPlanning, and a False result means the connector reported a
    ''' failure, which goes to Err_Handler before returning.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ConsignmentPlanning(typTMS_ConsignmentPlanning, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds a single-row INSERT with every value written into the text as a literal. ID is left
    ''' out of the column list, so its value comes from the database. On an exception the returned
    ''' text is an EXEC of LogCriticalError naming this method, so a caller that runs the result
    ''' executes that procedure rather than a half-built INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try
            With typTMS_ConsignmentPlanning

                sReturn = " INSERT INTO [TMS_ConsignmentPlanning] "

                sReturn &= " ( "
                ' list all fields 
                sReturn &= "  [ConsignmentID] "
                sReturn &= ", [StatusID] "
                sReturn &= ", [LocationReferenceTypeID] "
                sReturn &= ", [LocationReferenceID] "
                sReturn &= ", [InProposedFlag] "
                sReturn &= ", [OutProposedFlag] "
                sReturn &= ", [InActualFlag] "
                sReturn &= ", [OutActualFlag] "
                sReturn &= ", [LastMovementDate] "
                sReturn &= ", [CNItemLineID] "
                sReturn &= ", [ActualArrivalTime] "
                sReturn &= " ) "

                sReturn &= " VALUES "

                sReturn &= " ( "
                ' list all variables 
                If ._SQL_ConsignmentID <> "" Then
                    ' When _SQL_ConsignmentID holds text, it is placed in the VALUES list as raw
                    ' SQL and the numeric ConsignmentID is ignored.
                    sReturn &= " " & ._SQL_ConsignmentID
                Else
                    sReturn &= "  " & .ConsignmentID
                End If

                ' The values follow the column list above one for one. A new column must be added
                ' in both lists at the same position, or values land in the wrong columns.
                sReturn &= ", " & .StatusID
                sReturn &= ", " & .LocationReferenceTypeID
                sReturn &= ", " & .LocationReferenceID
                sReturn &= ", " & .InProposedFlag
                sReturn &= ", " & .OutProposedFlag
                sReturn &= ", " & .InActualFlag
                sReturn &= ", " & .OutActualFlag
                ' LastMovementDate is always the server's current time on insert; the object's own
                ' LastMovementDate is not used here.
                sReturn &= ", GetDate() "
                sReturn &= ", " & .CNItemLineID
                ' Date2SQL renders ActualArrivalTime as SQL text; how an unset date is written
                ' depends on the connector.
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime)
                sReturn &= " ) "

            End With

        Catch ex As Exception

            ' handle error 
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Return query 
        Return sReturn

    End Function

#End Region

#Region "Split Planning"

    ''' <summary>
    ''' Copies the consignment's planning rows once per item line. Each TMS_ConsignmentPlanning row
    ''' for lConsignmentID is joined through TMS_ConsignmentLine to every TMS_CNItemLine of the
    ''' consignment, and each copy takes that item line's ID as CNItemLineID. For example, two
    ''' planning rows and three item lines give six new rows. The location filters apply only to
    ''' values above 0, so the default -1 copies every location. The text is returned for the caller
    ''' to run, and SplitTrackingRecords appends the manifest statement to it.
    ''' </summary>
    Public Shared Function GetSQL_SplitInsertPlanning(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars,
                                                       Optional ByVal lLocationReferenceTypeID As Long = -1, Optional ByVal lLocationReferenceID As Long = -1) As String

        Dim sReturn As String = ""

        Try
            sReturn = " INSERT INTO [TMS_ConsignmentPlanning] "

            sReturn &= " ( "
            ' list all fields 
            sReturn &= "  [ConsignmentID] "
            sReturn &= ", [LocationReferenceTypeID] "
            sReturn &= ", [LocationReferenceID] "
            sReturn &= ", [InProposedFlag] "
            sReturn &= ", [OutProposedFlag] "
            sReturn &= ", [InActualFlag] "
            sReturn &= ", [OutActualFlag] "
            sReturn &= ", [StatusID] "
            sReturn &= ", [LastMovementDate] "
            sReturn &= ", [CNItemLineID] "
            sReturn &= ", [ActualArrivalTime] "
            sReturn &= " )  " & vbNewLine

            sReturn &= " SELECT "

            ' ConsignmentID comes from the consignment line, and the join keeps it equal to the
            ' planning row's ConsignmentID.
            sReturn &= "  TMS_ConsignmentLine.[ConsignmentID] "
            sReturn &= ", TMS_ConsignmentPlanning.[LocationReferenceTypeID] "
            sReturn &= ", TMS_ConsignmentPlanning.[LocationReferenceID] "
            sReturn &= ", TMS_ConsignmentPlanning.[InProposedFlag] " & vbNewLine
            sReturn &= ", TMS_ConsignmentPlanning.[OutProposedFlag] " & vbNewLine
            sReturn &= ", TMS_ConsignmentPlanning.[InActualFlag] " & vbNewLine
            sReturn &= ", TMS_ConsignmentPlanning.[OutActualFlag] " & vbNewLine

            sReturn &= ", TMS_ConsignmentPlanning.[StatusID] "
            sReturn &= ", TMS_ConsignmentPlanning.[LastMovementDate] "
            ' This alias is what ties each copy to one item. All other values are taken unchanged
            ' from the source planning row.
            sReturn &= ", TMS_CNItemLine.ID AS [CNItemLineID] "
            sReturn &= ", TMS_ConsignmentPlanning.[ActualArrivalTime] "
            sReturn &= " FROM TMS_ConsignmentPlanning " & vbNewLine
            sReturn &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
            ' This is an inner join, so a consignment with no item lines yet produces no copies.
            sReturn &= " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID " & vbNewLine
            sReturn &= " WHERE TMS_ConsignmentPlanning.ConsignmentID = " & lConsignmentID & vbNewLine

            ' The filters are appended after the WHERE on lConsignmentID, so they narrow the
            ' copied rows with AND.
            If lLocationReferenceTypeID > 0 Then
                sReturn &= " AND LocationReferenceTypeID = " & lLocationReferenceTypeID
            End If

            If lLocationReferenceID > 0 Then
                sReturn &= " AND LocationReferenceID = " & lLocationReferenceID
            End If

        Catch ex As Exception

            ' handle error 
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Return query 
        Return sReturn

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Rewrites every column of the row with the matching ID from the object's current values, so
    ''' any property left at its default overwrites the stored value. With bDoNotUpdateMovementDate
    ''' True the LastMovementDate column is left out and keeps its stored value. Otherwise it is set
    ''' to the server time. The object's own LastMovementDate is never written.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotUpdateMovementDate As Boolean = False) As String

        Dim sReturn As String = ""

        Try
            With typTMS_ConsignmentPlanning

                sReturn = " UPDATE [TMS_ConsignmentPlanning] "

                sReturn &= " SET "
                ' list all fields 
                sReturn &= "  [ConsignmentID] = " & .ConsignmentID
                sReturn &= ", [StatusID] = " & .StatusID
                sReturn &= ", [LocationReferenceTypeID] = " & .LocationReferenceTypeID
                sReturn &= ", [LocationReferenceID] = " & .LocationReferenceID
                sReturn &= ", [InProposedFlag] = " & .InProposedFlag
                sReturn &= ", [OutProposedFlag] = " & .OutProposedFlag
                sReturn &= ", [InActualFlag] = " & .InActualFlag
                sReturn &= ", [OutActualFlag] = " & .OutActualFlag
                ' The clause begins with its own comma, so leaving it out still gives a valid SET
                ' list between the flags and CNItemLineID.
                If Not bDoNotUpdateMovementDate Then sReturn &= ", [LastMovementDate] = GetDate() "
                sReturn &= ", [CNItemLineID] = " & .CNItemLineID
                sReturn &= ", [ActualArrivalTime] = " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime)
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                ' ID is appended last so the statement touches only that one row. The object must
                ' carry the stored ID.
                sReturn &= .ID

            End With

        Catch ex As Exception

            ' handle error 
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Return query 
        Return sReturn

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Only the object's ID is used; the other properties have no effect on which row is deleted.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try
            sReturn = " DELETE [TMS_ConsignmentPlanning] "

            sReturn &= " WHERE "
            ' An ID matching no row deletes nothing, and the text is still returned as normal.
            sReturn &= " [ID] = " & typTMS_ConsignmentPlanning.ID
        Catch ex As Exception

            ' handle error 
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Return query 
        Return sReturn

    End Function

#End Region

#Region "Get TMS_ConsignmentPlanning Object"

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM, or after the wrapped query, so it must be a
    ''' complete trailing clause such as " WHERE [ID] = 5", or an empty string. With
    ''' bExcludeBackOrders the SELECT is wrapped in a derived table aliased TMS_ConsignmentPlanning.
    ''' Conditions written against that table name or its bare column names therefore work in both
    ''' modes.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentPlanning(sCondition As String, typConnection As clsConnectionVars, Optional ByVal bExcludeBackOrders As Boolean = False) As String

        Dim sReturn As String = ""

        Try
            ' The opening "SELECT * FROM (" must pair with the closing alias added in the second
            ' bExcludeBackOrders block below.
            If bExcludeBackOrders Then
                sReturn &= " SELECT * FROM ("
            End If

            sReturn &= " SELECT "
            ' list all fields 
            sReturn &= "  [TMS_ConsignmentPlanning].[ID] "
            sReturn &= ", [TMS_ConsignmentPlanning].[ConsignmentID] "
            sReturn &= ", [TMS_ConsignmentPlanning].[StatusID] "
            sReturn &= ", [TMS_ConsignmentPlanning].[LocationReferenceTypeID] "
            sReturn &= ", [TMS_ConsignmentPlanning].[LocationReferenceID] "
            sReturn &= ", [TMS_ConsignmentPlanning].[InProposedFlag] "
            sReturn &= ", [TMS_ConsignmentPlanning].[OutProposedFlag] "
            sReturn &= ", [TMS_ConsignmentPlanning].[InActualFlag] "
            sReturn &= ", [TMS_ConsignmentPlanning].[OutActualFlag] "
            sReturn &= ", [TMS_ConsignmentPlanning].[LastMovementDate] "
            sReturn &= ", [TMS_ConsignmentPlanning].[CNItemLineID] "
            sReturn &= ", [TMS_ConsignmentPlanning].[ActualArrivalTime] "
            sReturn &= " FROM [TMS_ConsignmentPlanning] " & vbNewLine

            If bExcludeBackOrders Then
                ' The LEFT JOINs keep planning rows that have no item line, order line or order.
                ' Such rows reach the WHERE with a NULL BackOrderNo.
                sReturn &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
                sReturn &= " LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID " & vbNewLine
                sReturn &= " LEFT JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID " & vbNewLine
                ' ISNULL turns a missing BackOrderNo into '00'. Rows with no linked order are
                ' therefore kept, and only rows whose order has a BackOrderNo other than '00' are
                ' dropped.
                sReturn &= " WHERE ISNULL(CustomerOrder.BackOrderNo, '00') = '00' " & vbNewLine
                ' The alias keeps the outer column names the same as the unwrapped query's.
                sReturn &= " ) AS TMS_ConsignmentPlanning " & vbNewLine
            End If

            ' Return select query with all relavent joins 
            sReturn &= sCondition

        Catch ex As Exception

            ' handle error 
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' return 
        Return sReturn

    End Function

    '' Populate an TMS_ConsignmentPlanning using the unique key 
    Public Shared Function GetTMS_ConsignmentPlanning(lTMS_ConsignmentPlanningID As Long, typConnection As clsConnectionVars) As cls_TMS_ConsignmentPlanning

        ' Delegates to the String overload with " WHERE [ID] = n". When no row has that ID, the
        ' caller gets the new, unfilled object from Populate_TMS_ConsignmentPlanning.
        Dim typReturn As New cls_TMS_ConsignmentPlanning

        Try
            typReturn = GetTMS_ConsignmentPlanning(" WHERE [ID] = " & lTMS_ConsignmentPlanningID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    '' Populate an TMS_ConsignmentPlanning using the whereclause given 
    Public Shared Function GetTMS_ConsignmentPlanning(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_ConsignmentPlanning

        ' Always reads without back-order filtering and keeps only row 0. A clause that matches
        ' several rows returns just the first one the database gives, unless sSearchClause adds an
        ' ORDER BY.
        Dim typReturn As New cls_TMS_ConsignmentPlanning

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentPlanning(sSearchClause, typConnection)
            ' A failed query is not checked here; it is left to the DatasetIsEmpty test inside
            ' Populate_TMS_ConsignmentPlanning.
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typReturn = Populate_TMS_ConsignmentPlanning(dstDataset, typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

#End Region

#Region "Consignment Planning"

    ''' <summary>
    ''' Returns one object per returned row, in result order, so sSearchClause may end in ORDER BY
    ''' to control the list order. An empty list means either no rows or an error that has already
    ''' been reported.
    ''' </summary>
    Public Shared Function GetConsignmentPlanning(ByVal sSearchClause As String,
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal bExcludeBackOrders As Boolean = False) As List(Of cls_TMS_ConsignmentPlanning)

        Dim lstConsignmentPlanning As New List(Of cls_TMS_ConsignmentPlanning)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentPlanning(sSearchClause, typConnection, bExcludeBackOrders)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case -1
                    'Error occurred
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case 1
                    'No data exists
                Case 0
                    'Data exists
                    For lRow = 0 To dstDataset.Tables(0).Rows.Count - 1
                        ' Populate_TMS_ConsignmentPlanning repeats the emptiness test for each row
                        ' and reads the row at lRow. The Integer loop counter widens to its Long
                        ' parameter.
                        Dim typConsignmentPlanning As cls_TMS_ConsignmentPlanning = Populate_TMS_ConsignmentPlanning(dstDataset, typConnection, lRow)

                        lstConsignmentPlanning.Add(typConsignmentPlanning)
                    Next

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstConsignmentPlanning

    End Function


    ''' <summary>
    ''' Splits each consignment line into one TMS_CNItemLine per unit and moves tracking onto those
    ''' item lines. With bUseTransaction True the caller already holds a transaction and must commit
    ''' or roll back. With False this method begins, commits and rolls back its own. It returns True
    ''' without changes when item lines already exist, and refuses delivered, invoiced or cancelled
    ''' consignments. A passed-in typConsignment is reused and changed in place: its lines may be
    ''' loaded, its subcontractor filled, and each line's CNItemLines grows.
    ''' </summary>
    Public Shared Function SplitConsignment(ByVal lConsignmentID As Long,
                                                    ByVal bUseTransaction As Boolean,
                                                    ByVal typConnection As clsConnectionVars,
                                                    Optional ByVal bSkipDGConsignments As Boolean = False,
                                                    Optional ByVal typConsignment As cls_TMS_Consignment = Nothing) As Boolean

        Try

            Dim sSQL As String = ""
            ' TOP 1 is enough because only existence matters. A single item line under any of the
            ' consignment's lines counts as already split.
            sSQL = " SELECT TOP 1 ID "
            sSQL &= " FROM TMS_CNItemLine "
            sSQL &= " WHERE ConsignmentLineID IN ( "
            sSQL &= "    SELECT ID FROM TMS_ConsignmentLine WHERE ConsignmentID  = " & lConsignmentID & ")"
            Dim dtsCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCheck)
                Case -1
                    'Error occured
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' This return and the status check below both come before any transaction is
                    ' opened, so nothing needs rolling back.
                    Return False

                Case 1
                    'No records - continue

                Case 0
                    'Records exists. Items have already been split.
                    Return True
            End Select

            Dim arrConsignmentLines As cls_TMS_ConsignmentLine()
            Dim typNewLine As New cls_TMS_CNItemLine
            Dim bOK As Boolean
            ' Numbers items across the whole consignment, starting at 1, not per line. The stored
            ' barcodes below are matched by this number.
            Dim iItemNo As Integer
            ' These totals are reset for each consignment line. They hold the rounded shares
            ' handed out so far, and the line's last item takes the remainder.
            Dim decTotalWeight As Decimal = 0
            Dim decTotalCubic As Decimal = 0
            Dim decTotalPlSpaces As Decimal = 0
            Dim decTotalDGWeight As Decimal = 0
            Dim sDGQuestion As String = ""
            Dim dtbBarcodeDetails As DataTable
            Dim drBarcode As DataRow()
            ' Holds the one "?" parameter for the barcode image update; its value is replaced for
            ' each item.
            Dim hshBarcodeParms As New Hashtable
            Dim bConsBasedGenerateBarcode As Boolean = False
            Dim typFreeContainer As cls_TMS_ConsignmentContainer = Nothing
            Dim lstContainers As New List(Of cls_TMS_ConsignmentContainer)
            Dim bContainerTracking As Boolean = False
            ' Caches the check for the BarcodeImage column, so the database is asked at most once
            ' per call.
            Dim bFieldExists As Boolean = False

            Dim enumBarcodeFormat As clsConsignmentBarcode.enumConsignmentBarcodeFormat

            If typConsignment Is Nothing Then typConsignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, False)

            'Consignments in these physical states cannot be split
            Dim eStatus As eConsignOperStatus = clsConsignmentStatusVar.GetEnumValue(typConsignment.PhysicalStatusID, typConnection)
            ' The check uses the physical status, mapped through clsConsignmentStatusVar, and
            ' shows the clsTMS_Tracking_1 message before refusing.
            Select Case eStatus
                Case eConsignOperStatus.Delivered, eConsignOperStatus.Invoiced, eConsignOperStatus.Cancelled
                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Tracking_1", MsgBoxStyle.Exclamation)
                    Return False
            End Select

            'Check if the freight type uses container tracking
            If clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.ID, typConsignment.FreightTypeID, ManageParameters.ReturnTypes.FlagField1, False) Then
                bContainerTracking = True
                If typConsignment IsNot Nothing Then
                    lstContainers = typConsignment.ContainerLines
                Else
                    lstContainers = clsConsignmentContainer.GetTMS_ConsignmentContainerList("WHERE ConsignmentID = " & lConsignmentID, typConnection)
                End If
            End If

            ' Lines are loaded only when typConsignment has none. They are stored back on it
            ' because it is handed to the barcode and initial planning helpers later.
            If typConsignment.ConsignmentLines Is Nothing OrElse typConsignment.ConsignmentLines.Length = 0 Then
                arrConsignmentLines = clsConsignmentLine.GetConsignmentLines(lConsignmentID, typConnection, clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine, False)
                typConsignment.ConsignmentLines = arrConsignmentLines
            Else
                arrConsignmentLines = typConsignment.ConsignmentLines
            End If


            ' With AndAlso, BeginTransaction is called only when this method owns the transaction.
            ' If it cannot start, False is returned with nothing written.
            If Not bUseTransaction AndAlso Not typConnection.dbcConnector.BeginTransaction Then
                Return False
            End If

            ' The barcodes already recorded for the consignment, keyed by ItemNo, are read once
            ' here. They are reused whenever barcodes are not generated.
            sSQL = " SELECT ConsignmentID, ItemNo, BarCode, ConsignmentLineID"
            sSQL &= " FROM TMS_CNItemDetail "
            sSQL &= " WHERE ConsignmentID = " & lConsignmentID
            dtbBarcodeDetails = typConnection.dbcConnector.GetDataTable(sSQL)

            ' With no lines the loop never sets bOK, so False is returned. When this method owns
            ' the transaction, it is rolled back.
            If arrConsignmentLines.Length = 0 Then
                typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, "Consignment number " & typConsignment.Consignment_Number & " could not be split. It does not contain any lines.")
            End If

            enumBarcodeFormat = clsConsignmentBarcode.enumConsignmentBarcodeFormat.undefined
            ' A positive print form ID switches every item to a barcode generated by
            ' GenerateBarcode with enumBarcodeFormat, instead of a stored or merged barcode.
            If clsConsignment.GetConsignmentSubcontractorConsignmentLabelPrintFormID(typConsignment.ID, typConnection, enumBarcodeFormat, "", False) > 0 Then
                bConsBasedGenerateBarcode = True
            End If

            For iLine As Integer = 0 To arrConsignmentLines.Length - 1
                Dim iLineQty As Integer
                Dim iDGItemCount As Integer

                'Check if multiple items exist on line
                iLineQty = CInt(Math.Ceiling(arrConsignmentLines(iLine).Items) + Math.Ceiling(arrConsignmentLines(iLine).Pallets))

                ' The totals start at 0 for each line so the remainder on its last unit uses only
                ' that line's shares.
                decTotalWeight = 0
                decTotalPlSpaces = 0
                decTotalCubic = 0
                decTotalDGWeight = 0
                iDGItemCount = 0

                'Does the consignment line contain DG weight?
                'If so, check if the required quantity is greater than 1. Then the DG weight needs to be split manually.
                'Otherwise it can be split automatically.
                If arrConsignmentLines(iLine).DGWeightValue > 0 And iLineQty > 1 Then
                    ' Reached only for a DG line with more than one unit, and it has three
                    ' outcomes. An interactive skip request cancels the whole split. A skip
                    ' request with messages suppressed gives units a share. Otherwise the user is
                    ' asked how many units carry the DG weight.
                    If bSkipDGConsignments Then
                        'Cancel split
                        If Not typConnection.chlHandler.SuppressMessages Then
                            typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, "Consignment number " & typConsignment.Consignment_Number & " could not be split automatically. It contains DG Weight which needs to be allocated manually." & Environment.NewLine &
                                                      "To split this consignment, open it in edit mode and save it. You'll then be asked to allocate the DG Weight.")
                            ' Exit For leaves the line loop with bOK False, so the transaction is
                            ' rolled back when this method owns it.
                            bOK = False
                            Exit For
                        Else
                            ' With messages suppressed the split goes ahead, and the sum of Items
                            ' and Pallets is used as the number of units carrying DG weight.
                            iDGItemCount = arrConsignmentLines(iLine).Items + arrConsignmentLines(iLine).Pallets
                        End If
                    Else
                        'Split the line and use the new line to manually enter the dg weight
                        With arrConsignmentLines(iLine)

                            ' The outer test used iLineQty, which rounds up, so this sum can still
                            ' be 1 or less. Items 0.5 and Pallets 0.5 give iLineQty 2 but a sum of
                            ' 1, and iDGItemCount is then set to 1 without asking.
                            If Not typConnection.chlHandler.SuppressMessages And (arrConsignmentLines(iLine).Items + arrConsignmentLines(iLine).Pallets) > 1 Then
                                ' The question's placeholders are filled with the line's
                                ' description, line number, formatted DG weight, DG weight type,
                                ' quantity and formatted weight.
                                sDGQuestion = typConnection.chlHandler.GetMLMessage("clsTMS_Tracking_SplitDGQuestion", New String() {.Description, .LineNumber, typConnection.mlpProcessor.FormatNumber(.DGWeightValue, "Decimal"), .DGWeightType, CDbl(.Items + .Pallets), typConnection.mlpProcessor.FormatNumber(.Weight, "Decimal")})
                            Else
                                'For single quantity, set the qty on the new line to the original qty since we won't get a chance to key it in fully
                                iDGItemCount = arrConsignmentLines(iLine).Items + arrConsignmentLines(iLine).Pallets
                            End If
                        End With

                        If Not typConnection.chlHandler.SuppressMessages And (arrConsignmentLines(iLine).Items + arrConsignmentLines(iLine).Pallets) > 1 Then
                            ' Val reads the leading number of the reply, so a cancelled, blank or
                            ' non-numeric answer gives 0. That is reported and then treated as 1.
                            iDGItemCount = Val(InputBox(sDGQuestion, "DG Summary Details"))
                            If iDGItemCount = 0 Then
                                typConnection.chlHandler.MLMsg_Handler("clsTMS_Tracking_2", MsgBoxStyle.Exclamation)
                                iDGItemCount = 1
                            End If
                        End If
                    End If

                End If

                ' A single unit always carries the whole DG weight.
                If arrConsignmentLines(iLine).DGWeightValue > 0 And iLineQty = 1 Then
                    iDGItemCount = 1
                End If

                For iItem As Integer = 0 To iLineQty - 1
                    iItemNo += 1

                    'Get the Weight, Cubic and Pallet Spaces for the new item line. For the last line simply substract all previous items weights from the original weight
                    typNewLine = New cls_TMS_CNItemLine
                    typNewLine.ConsignmentLineID = arrConsignmentLines(iLine).ID
                    typNewLine.CustomerOrderLineID = arrConsignmentLines(iLine).CustomerOrderLineID
                    typNewLine.StockOrderLineID = arrConsignmentLines(iLine).StockOrderLineID
                    typNewLine.ItemNo = iItemNo
                    ' Each unit is either one pallet or one item. If the source line has any
                    ' pallets, every unit is marked as a pallet, so Items 2 with Pallets 1 produce
                    ' three lines with Pallets = 1.
                    If arrConsignmentLines(iLine).Pallets > 0 Then
                        typNewLine.Pallets = 1
                    Else
                        typNewLine.Items = 1
                    End If

                    ' Every unit except the last takes an even share rounded to 6 places, or to 2
                    ' for pallet spaces. The last unit takes what is left, so the parts add up
                    ' exactly: Weight 10 over 3 units gives 3.333333, 3.333333 and 3.333334.
                    If iItem < (iLineQty - 1) Then
                        typNewLine.Weight = gcmlFunction.RoundNumber(arrConsignmentLines(iLine).Weight / iLineQty, 6)
                        ' The first iDGItemCount units share the DG weight, and the unit at
                        ' iDGItemCount - 1 takes the remainder. DG 10 with iDGItemCount 3 and 4
                        ' units gives 3.333333, 3.333333, 3.333334 and 0 for the last.
                        If iDGItemCount > 0 And iItem < iDGItemCount Then
                            If iItem = (iDGItemCount - 1) Then
                                typNewLine.DGWeightValue = arrConsignmentLines(iLine).DGWeightValue - decTotalDGWeight
                            Else
                                typNewLine.DGWeightValue = gcmlFunction.RoundNumber(arrConsignmentLines(iLine).DGWeightValue / CDec(iDGItemCount), 6)
                            End If
                        Else
                            typNewLine.DGWeightValue = 0
                        End If
                        typNewLine.PalletSpaces = gcmlFunction.RoundNumber(arrConsignmentLines(iLine).PalletSpaces / iLineQty, 2)
                        typNewLine.Cubic = gcmlFunction.RoundNumber(arrConsignmentLines(iLine).Cubic / iLineQty, 6)

                        ' These totals feed the last unit's remainder in the Else branch.
                        decTotalWeight += typNewLine.Weight
                        decTotalCubic += typNewLine.Cubic
                        decTotalPlSpaces += typNewLine.PalletSpaces
                        decTotalDGWeight += typNewLine.DGWeightValue
                    Else
                        ' For a single-unit line the totals are still 0, so the whole line's
                        ' values are copied.
                        typNewLine.Weight = arrConsignmentLines(iLine).Weight - decTotalWeight
                        typNewLine.Cubic = arrConsignmentLines(iLine).Cubic - decTotalCubic
                        typNewLine.PalletSpaces = arrConsignmentLines(iLine).PalletSpaces - decTotalPlSpaces
                        typNewLine.DGWeightValue = arrConsignmentLines(iLine).DGWeightValue - decTotalDGWeight
                    End If

                    ' The subcontractor's customer identifier comes from the description of the
                    ' SUBCONTRACTOR_CHARGE_ACCOUNTS parameter that matches the customer order's
                    ' charge account. It is set before GenerateBarcode, which also receives the
                    ' new line's ArticleNumber and Barcode2D.
                    If bConsBasedGenerateBarcode = True Then
                        clsConsignment.PopulateSubcontractor(typConsignment, typConnection)
                        Dim customerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typConsignment.CustomerOrderID, typConnection, True)
                        typConsignment._SubContractor._CustomerIdentifier = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_CHARGE_ACCOUNTS", ManageParameters.ReturnTypes.ID, customerOrder.SubcontractorChargeAccountID, ReturnTypes.Description, False, False)

                        typNewLine.Barcode = clsConsignmentBarcode.GenerateBarcode(typConsignment, typNewLine, iItemNo, typConnection, enumBarcodeFormat, typNewLine.ArticleNumber, typNewLine.Barcode2D)
                    Else
                        'Set new line text based on barcode detail
                        drBarcode = dtbBarcodeDetails.Select("ItemNo=" & iItemNo)

                        ' The first stored barcode with this consignment-wide item number is
                        ' reused. If there is none, one is built from the label merge format for
                        ' this item and line.
                        If drBarcode.Length > 0 Then
                            typNewLine.Barcode = drBarcode(0).Item("Barcode")
                        Else
                            typNewLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typConsignment, iItemNo, typNewLine.ConsignmentLineID, typConnection)
                        End If
                    End If

                    ' Containers are handed out in list order. A container counts as free while
                    ' its CNItemLineID is 0, and it is linked to the item after the insert below,
                    ' so the next unit picks the next one. When none is free, the barcode set
                    ' above is kept.
                    If bContainerTracking Then
                        'Assign a container number to each new line using the container list for this consignment
                        typFreeContainer = lstContainers.FirstOrDefault(Function(typContainer As cls_TMS_ConsignmentContainer) typContainer.CNItemLineID = 0)

                        ' A blank container number keeps the barcode, but the container is still
                        ' linked to the item below.
                        If typFreeContainer IsNot Nothing AndAlso typFreeContainer._ContainerNo <> "" Then typNewLine.Barcode = typFreeContainer._ContainerNo
                    End If

                    ' The insert runs inside the transaction. The identity is read straight after
                    ' it, so the ID belongs to this insert and can key the image update and the
                    ' container link.
                    sSQL = clsCNItemLine.GetSQL_Insert_TMS_CNItemLine(typNewLine, typConnection)
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bOK Then typNewLine.ID = typConnection.dbcConnector.Identity

                    ' An image is written only when one was left on the new line. The column check
                    ' runs once, and a missing column fails the split.
                    If bOK And typNewLine.BarcodeImage IsNot Nothing Then
                        If Not bFieldExists Then
                            dtsCheck = typConnection.dbcConnector.GetDataSet("SELECT ISNULL(COL_LENGTH('TMS_CNItemLine','BarcodeImage'),0) AS FieldExists")
                            ' COL_LENGTH returns NULL for a missing column, and ISNULL turns that
                            ' into 0.
                            If typConnection.dbcConnector.DatasetIsEmpty(dtsCheck) = TrueFalseErrorType.False AndAlso dtsCheck.Tables(0).Rows(0)("FieldExists") > 0 Then
                                bFieldExists = True
                            Else
                                'Barcode image field not found in database. Display error.
                                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "Barcode image field needed for AusPost barcodes not found.", MsgBoxStyle.Critical)
                                bOK = False
                            End If
                        End If

                        If bOK Then
                            'Image field found - Need to write barcode image to the db
                            sSQL = "UPDATE TMS_CNItemLine SET BarcodeImage = ? WHERE ID = " & typNewLine.ID
                            ' The image bytes from ImageToBytes go in as a parameter through the
                            ' hashtable rather than into the SQL text.
                            hshBarcodeParms("?") = clsImages.ImageToBytes(typNewLine.BarcodeImage, eImageDocType.Other, typConnection)
                            bOK = typConnection.dbcConnector.ExecTransaction(sSQL, hshBarcodeParms)
                        End If
                    End If

                    If bOK AndAlso bContainerTracking AndAlso typFreeContainer IsNot Nothing Then
                        'Link the container to the new item line
                        typFreeContainer.CNItemLineID = typNewLine.ID
                        ' The in-memory container is updated before it is written, which also
                        ' marks it as taken for the next unit's lookup.
                        bOK = typConnection.dbcConnector.ExecTransaction(clsConsignmentContainer.GetSQL_Update_TMS_ConsignmentContainer(typFreeContainer, typConnection))
                    End If

                    ' Each item line is appended to its consignment line's CNItemLines, so a
                    ' passed-in typConsignment shows the split items after the call.
                    arrConsignmentLines(iLine).CNItemLines.Add(typNewLine)

                    ' The first failed write stops this unit loop, and the check after it stops
                    ' the line loop too.
                    If Not bOK Then Exit For

                Next

                If Not bOK Then Exit For

            Next

            'Update tracking records and create pending tracking entries
            If bOK Then
                ' Runs only after every item line exists, because its INSERT…SELECT copies rows
                ' once per TMS_CNItemLine found for the consignment.
                bOK = SplitTrackingRecords(lConsignmentID, typConnection)
            End If

            'Create initial consignment planning line
            If bOK And bContainerTracking Then
                If typConsignment Is Nothing Then
                    typConsignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, False)
                    typConsignment.ContainerLines = lstContainers
                End If
                ' The initial planning line is built from the consignment and a new line that
                ' holds only the ConsignmentID.
                Dim typNewConsLine As New cls_TMS_ConsignmentLine
                typNewConsLine.ConsignmentID = lConsignmentID
                sSQL = clsConsignmentLine.GetSQL_InsertInitialPlanning(typConsignment, typNewConsLine, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If Not bUseTransaction Then
                ' The commit happens only when this method began the transaction. A failed commit
                ' turns bOK False and falls into the rollback below.
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bOK And Not bUseTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The connector error is reported and then cleared, so a later call does not
                    ' report it again.
                    typConnection.dbcConnector.ClearErrorException()
                End If
                Return False
            End If

            ' With bUseTransaction True, bOK is returned without committing or rolling back, which
            ' leaves both to the caller.
            Return bOK

        Catch ex As Exception
            ' An exception rolls back only a transaction this method began.
            If Not bUseTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Runs two steps in the open transaction. The first is one batch of two INSERT…SELECT
    ''' statements copying planning and manifest rows onto each item line. The second is one batch
    ''' deleting the consignment-level rows with CNItemLineID = 0. The copies must come first
    ''' because they are read from those rows. For one planning row and three item lines, three rows
    ''' are added and the original is removed. Returns False on the first failed step or on an
    ''' exception.
    ''' </summary>
    Private Shared Function SplitTrackingRecords(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_SplitInsertPlanning(lConsignmentID, typConnection)
            ' The manifest statement is appended to the planning text so both run as one batch.
            sSQL &= clsManifestLine.GetSQL_SplitInsertManifestLine(lConsignmentID, typConnection)

            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bOK Then
                ' The two statements are separated only by a space and run as one batch, deleting
                ' manifest rows before planning rows.
                sSQL = "DELETE FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID & " AND CNItemLineID = 0 "
                sSQL &= "DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignmentID & " AND CNItemLineID = 0 "
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            Return bOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Groups the split, per-item rows of a planning DataView by location. Rows with CNItemLineID
    ''' &gt; 0 that run together with the same LocationReferenceTypeID and LocationReferenceID
    ''' become one header row holding summed quantities. Copies of every row in the group go into a
    ''' new child table, Table0, linked by HeaderID under sRelationName. Absorbed rows are removed,
    ''' and the remaining rows get CNItemLineID 0. The table must not already have HeaderID or
    ''' Deleted columns; a repeated call fails at Columns.Add and is reported.
    ''' </summary>
    Public Shared Sub ProcessSplitRecords(ByVal dtvLines As DataView, ByVal sRelationName As String, ByVal typConnection As clsConnectionVars)

        Try
            'Add header ID column to consignment line dataview

            dtvLines.Table.Columns.Add(New DataColumn("HeaderID", GetType(Long)))
            Dim drvRow As DataRowView
            Dim drwSourceRow As DataRow()
            Dim iRowCount As Integer
            Dim lMaxHeaderID As Long
            ' HeaderID is added before Clone so the child table gets it too, which the relation at
            ' the end needs. Deleted is added after Clone and so goes onto each table separately.
            Dim dtbNewLines As DataTable = dtvLines.Table.Clone
            dtbNewLines.TableName = "Table0"

            ' Any table already at index 1 is dropped, so the new child becomes Tables(1), which
            ' AddTrackingToItemsTable addresses by index. The first relation is removed beforehand
            ' because a table still in a relation cannot be removed.
            If dtvLines.Table.DataSet.Tables.Count > 1 Then
                If dtvLines.Table.DataSet.Relations.Count > 0 Then
                    dtvLines.Table.DataSet.Relations.RemoveAt(0)
                End If
                dtvLines.Table.DataSet.Tables.RemoveAt(1)
            End If
            dtvLines.Table.DataSet.Tables.Add(dtbNewLines)
            dtvLines.Table.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            ' Commits the row states so the Delete and AcceptChanges pair below removes rows
            ' outright.
            dtvLines.Table.AcceptChanges()
            dtbNewLines.Columns.Add(New DataColumn("Deleted", GetType(Integer)))

            'Limit the dataview to the autosplit records only
            dtvLines.RowFilter = "CNItemLineID > 0 "

            ' iRowCount is the row's position in the filtered view and becomes the starting point
            ' for grouping. A new Deleted column is DBNull, which Val reads as 0, so only rows
            ' already absorbed into an earlier group are skipped.
            For Each drvRow In dtvLines
                If Val(drvRow.Item("Deleted").ToString) = 0 Then AddTrackingToItemsTable(drvRow, dtvLines, lMaxHeaderID, iRowCount, typConnection)
                iRowCount += 1
            Next

            dtvLines.Table.AcceptChanges()

            'Delete unused lines
            drwSourceRow = dtvLines.Table.Select("Deleted = " & 1)
            ' Only rows marked 1 are deleted. Header rows are 0 and rows outside the filter were
            ' never marked, so both stay.
            For Each drwRow As DataRow In drwSourceRow
                drwRow.Delete()
            Next
            dtvLines.Table.AcceptChanges()
            dtvLines.RowFilter = ""

            ' With the filter cleared, every remaining row, header or not, has its CNItemLineID
            ' set to 0.
            For Each drvRow In dtvLines
                drvRow.Item("CNItemLineID") = 0
            Next

            ' The relation is added only when at least one header exists. createConstraints False
            ' means no unique or foreign key constraint is created on HeaderID.
            If lMaxHeaderID > 0 Then dtvLines.Table.DataSet.Relations.Add(New DataRelation(sRelationName, dtvLines.Table.Columns("HeaderID"), dtbNewLines.Columns("HeaderID"), False))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Starts at iStartingPos in a fresh view with the same filter and sort, and walks forward
    ''' while rows keep the source row's location pair, reading a null location ID as 0. Each
    ''' matching row, the source row included, is imported into Tables(1) with the new HeaderID and
    ''' marked Deleted. The quantities of the other rows are added to rowSource. Only consecutive
    ''' rows are grouped, so the view's sort order decides the groups: A and B at one location
    ''' followed by C elsewhere give header 1 over A and B, then header 2 for C.
    ''' </summary>
    Private Shared Sub AddTrackingToItemsTable(ByVal rowSource As DataRowView, ByVal dtvLines As DataView, ByRef lMaxHeaderID As Long, ByVal iStartingPos As Integer, ByVal typConnection As clsConnectionVars)

        Try
            'Add new consignment line to table depending on whether a match exists for the same place. All matching places will be combined into one record
            'Find lines matching rowSource
            Dim rowMatch As DataRowView
            Dim rowNewLine As DataRow
            Dim iRowCount As Integer
            ' A separate view is used so that its positions match those of the filtered view the
            ' caller is iterating.
            Dim dvSource As New DataView(dtvLines.Table, dtvLines.RowFilter, dtvLines.Sort, dtvLines.RowStateFilter)
            Dim lStatus As Long
            Dim sStatus As String = ""

            ' lMaxHeaderID is ByRef, so each call takes the next number, and the caller ends with
            ' the count of headers made.
            lMaxHeaderID += 1

            ' Nulls are set to 0 so the additions below never meet DBNull.
            If IsDBNull(rowSource.Item("Items")) Then rowSource.Item("Items") = 0
            If IsDBNull(rowSource.Item("Pallets")) Then rowSource.Item("Pallets") = 0
            If IsDBNull(rowSource.Item("PalletSpaces")) Then rowSource.Item("PalletSpaces") = 0
            If IsDBNull(rowSource.Item("Weight")) Then rowSource.Item("Weight") = 0
            If IsDBNull(rowSource.Item("Cubic")) Then rowSource.Item("Cubic") = 0

            Dim lLocRef1 As Long = rowSource.Item("LocationReferenceTypeID")
            Dim lLocRef2 As Long
            If IsDBNull(rowSource.Item("LocationReferenceID")) Then
                lLocRef2 = 0
            Else
                lLocRef2 = rowSource.Item("LocationReferenceID")
            End If

            For iRowCount = iStartingPos To dvSource.Count - 1
                Dim lCheck1 As Long
                Dim lCheck2 As Long
                rowMatch = dvSource.Item(iRowCount)

                If IsDBNull(rowMatch.Item("LocationReferenceTypeID")) Then
                    lCheck1 = 0
                Else
                    lCheck1 = rowMatch.Item("LocationReferenceTypeID")
                End If

                If IsDBNull(rowMatch.Item("LocationReferenceID")) Then
                    lCheck2 = 0
                Else
                    lCheck2 = rowMatch.Item("LocationReferenceID")
                End If

                If Not lCheck1 = lLocRef1 Or Not lCheck2 = lLocRef2 Then
                    Exit For
                End If

                ' ImportRow copies the row into the child table, and the copy is then reached as
                ' that table's last row.
                dtvLines.Table.DataSet.Tables(1).ImportRow(rowMatch.Row)

                'Update the ID for the new row
                rowNewLine = dtvLines.Table.DataSet.Tables(1).Rows(dtvLines.Table.DataSet.Tables(1).Rows.Count - 1)
                rowNewLine.Item("HeaderID") = lMaxHeaderID
                ' The mark stops the caller's loop from making this row a header of its own. The
                ' source row's mark is undone after the loop.
                rowMatch.Item("Deleted") = YesNoType.Yes

                'Update relevant fields on the original record to the total incl the container record
                If rowMatch.Item("ID") <> rowSource.Item("ID") Then
                    ' Values come from the imported copy, which holds the same values as rowMatch.
                    ' The source row is never added to itself.
                    rowSource.Item("Items") = rowSource.Item("Items") + If(IsDBNull(rowNewLine.Item("Items")), 0, rowNewLine.Item("Items"))
                    rowSource.Item("Pallets") = rowSource.Item("Pallets") + If(IsDBNull(rowNewLine.Item("Pallets")), 0, rowNewLine.Item("Pallets"))
                    rowSource.Item("PalletSpaces") = rowSource.Item("PalletSpaces") + If(IsDBNull(rowNewLine.Item("PalletSpaces")), 0, rowNewLine.Item("PalletSpaces"))
                    rowSource.Item("Weight") = rowSource.Item("Weight") + If(IsDBNull(rowNewLine.Item("Weight")), 0, rowNewLine.Item("Weight"))
                    rowSource.Item("Cubic") = rowSource.Item("Cubic") + If(IsDBNull(rowNewLine.Item("Cubic")), 0, rowNewLine.Item("Cubic"))
                End If

                ' The status text is taken once, from rowSource's LineStatus or StatusDesc column,
                ' whichever the table has. A later row with a different StatusID sets lStatus to
                ' -1 and clears the text, so a group with mixed statuses shows a blank status.
                If lStatus = 0 Then
                    lStatus = rowMatch.Item("StatusID")
                    If dtvLines.Table.Columns.Contains("LineStatus") Then
                        sStatus = rowSource.Item("LineStatus")
                    ElseIf dtvLines.Table.Columns.Contains("StatusDesc") Then
                        sStatus = rowSource.Item("StatusDesc")
                    End If
                ElseIf lStatus <> rowMatch.Item("StatusID") Then
                    lStatus = -1
                    sStatus = ""
                End If

            Next

            ' The source row was marked Deleted when it matched itself in the loop, so the mark is
            ' reset here to keep it as the header.
            rowSource.Item("Deleted") = YesNoType.No
            rowSource.Item("HeaderID") = lMaxHeaderID
            If dtvLines.Table.Columns.Contains("LineStatus") Then
                rowSource.Item("LineStatus") = sStatus
            ElseIf dtvLines.Table.Columns.Contains("StatusDesc") Then
                rowSource.Item("StatusDesc") = sStatus
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a tracking phrase for the consignment, built with GetMLMessage. Manifest lines whose
    ''' status parameter has NumField1 = 5 take priority and give an in-transit text. Without them,
    ''' planning rows marked in but not yet out decide between a depot, delivered or awaiting-pickup
    ''' text. An empty string means no match, or an error that has already been reported.
    ''' </summary>
    Public Shared Function GetConsignmentCurrentTrackingDescription(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String
        Try
            ' check item exists in manifest 

            Dim sSQL As String = ""
            sSQL = "select top 1 TMS_ManifestLine.ID, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID, TMS_Depot.Name AS Depot from TMS_ManifestLine " & vbNewLine
            sSQL &= " LEFT JOIN Param pTrackingStatus ON pTrackingStatus.ID = TMS_ManifestLine.LineStatusID" & vbNewLine
            sSQL &= " left join TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID" & vbNewLine
            sSQL &= " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_Manifest.ToDepotID" & vbNewLine
            ' TOP 1 has no ORDER BY, so when several such manifest lines exist, any one of them
            ' supplies the depots.
            sSQL &= " WHERE pTrackingStatus.NumField1 = 5 AND ConsignmentID=" & lConsignmentID
            Dim dtsManifest As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsManifest)
                Case 0
                    'Has tracking for current line ... get depot 
                    If dtsManifest.Tables(0).Rows(0)("FromDepotID") = dtsManifest.Tables(0).Rows(0)("ToDepotID") Then
                        ' The same from and to depot means a local movement, so no depot name is
                        ' shown.
                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_InTransit_Local", "")
                    Else
                        ' ProperCase turns a depot name such as "NORTH HUB" into "North Hub"
                        ' before it goes into the message.
                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_InTransit", StrConv(CStr(dtsManifest.Tables(0).Rows(0)("Depot")), VbStrConv.ProperCase))
                    End If

                Case 1
                    'No tracking, read from planning
                    sSQL = "SELECT" & vbNewLine
                    sSQL &= "TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.LocationReferenceTypeID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.LocationReferenceID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.StatusID " & vbNewLine
                    sSQL &= " , pStatus.NumField1 AS StatusEnum" & vbNewLine
                    ' Depot is filled only when the location type parameter has NumField1 = 3;
                    ' otherwise the column is NULL.
                    sSQL &= " , CASE WHEN pLocationReferenceType.NumField1 = 3 THEN TMS_Depot.Name END AS Depot " & vbNewLine
                    sSQL &= " FROM TMS_ConsignmentPlanning " & vbNewLine
                    sSQL &= " LEFT JOIN Param pStatus ON pStatus.ID = StatusID " & vbNewLine
                    sSQL &= " LEFT JOIN Param pLocationReferenceType ON pLocationReferenceType.ID = LocationReferenceTypeID " & vbNewLine
                    sSQL &= " LEFT JOIN TMS_Depot ON TMS_Depot.ID = LocationReferenceID " & vbNewLine
                    ' Rows count as current when they are marked in but not yet out.
                    sSQL &= " WHERE InActualFlag = 1 and OutActualFlag=0 AND TMS_ConsignmentPlanning.ConsignmentID=" & lConsignmentID
                    dtsManifest = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsManifest)
                        Case 1
                            'No planning record - blank
                            Return ""
                        Case 0
                            'Record found
                            If dtsManifest.Tables(0).Rows.Count = 1 Then
                                'Only one planning record - get status and depot
                                Select Case CType(dtsManifest.Tables(0).Rows(0)("StatusEnum"), e_TrackingStatus)
                                    ' Every status in this group shows the depot. The name is
                                    ' checked for a trailing "DEPOT" after trimming and
                                    ' upper-casing, so "Main depot" is shown as "Main Depot" while
                                    ' "Northside" becomes "Northside Depot".
                                    Case e_TrackingStatus.Proposed, e_TrackingStatus.Ready, e_TrackingStatus.Completed, e_TrackingStatus.Confirmed, e_TrackingStatus.Scheduled
                                        'Depot
                                        If dtsManifest.Tables(0).Rows(0)("Depot").ToString.Trim.ToUpper.EndsWith("DEPOT") Then
                                            Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", StrConv(dtsManifest.Tables(0).Rows(0)("Depot").ToString, VbStrConv.ProperCase))
                                        Else
                                            Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", StrConv(dtsManifest.Tables(0).Rows(0)("Depot").ToString, VbStrConv.ProperCase) & " Depot")
                                        End If
                                    Case e_TrackingStatus.Delivered
                                        'Delivered
                                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Delivered")
                                    Case e_TrackingStatus.Pickup, e_TrackingStatus.Notified
                                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_AwaitingPickup")
                                    Case Else
                                        Return ""
                                End Select
                            Else
                                'Multiple planning records
                                'If any delivered - consignment is delivered

                                If dtsManifest.Tables(0).Select("StatusEnum=6").Count > 0 Then
                                    Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Delivered")
                                    'For processed status - return depot
                                ElseIf dtsManifest.Tables(0).Select("StatusEnum IN (7,8,2,3,11)").Count > 0 Then

                                    ' The depot comes from the first row, whichever row matched
                                    ' the status test.
                                    If dtsManifest.Tables(0).Rows(0)("Depot").ToString.Trim.ToUpper.EndsWith("DEPOT") Then
                                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", StrConv(dtsManifest.Tables(0).Rows(0)("Depot").ToString, VbStrConv.ProperCase))
                                    Else
                                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", StrConv(dtsManifest.Tables(0).Rows(0)("Depot").ToString, VbStrConv.ProperCase) & " Depot")
                                    End If
                                Else
                                    ' Several rows with none of the listed statuses give no text.
                                    Return ""
                                End If
                            End If

                        Case -1
                            'Error Occurred
                            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return ""
                    End Select

                Case -1
                    'Error Occurred
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return ""

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the consignment's planning rows at one location type that are currently in, by the
    ''' actual or proposed flag, and not yet out by either flag. Each row carries the caller's grid
    ''' name, the consignment's pickup and delivery depots and its debtor. On an error, the empty
    ''' DataView created here is returned.
    ''' </summary>
    Public Shared Function GetConsignmentPlanningForManifest(ByVal lConsignmentID As Long, ByVal sGridName As String, ByVal eLocRefType As e_LocationReferenceType, ByVal typConnection As clsConnectionVars) As DataView

        Dim dtvPlanning As DataView = New DataView

        Try

            Dim sSQL As String = ""
            sSQL = "SELECT TMS_ConsignmentPlanning.ID" & vbNewLine
            sSQL &= ", TMS_ConsignmentPlanning.StatusID " & vbNewLine
            sSQL &= ", TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= ", TMS_ConsignmentPlanning.LocationReferenceTypeID " & vbNewLine
            ' Str2SQL renders sGridName as an SQL string, so every row carries it in a GridName
            ' column.
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(sGridName) & " AS GridName " & vbNewLine
            sSQL &= ", TMS_Consignment.DeliveryDepotID AS ConToDepotID" & vbNewLine
            sSQL &= ", TMS_Consignment.PickupDepotID AS ConFromDepotID" & vbNewLine
            sSQL &= ", TMS_Consignment.DebtorID " & vbNewLine
            sSQL &= " FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
            sSQL &= " WHERE TMS_ConsignmentPlanning.ConsignmentID = " & lConsignmentID & vbNewLine
            ' eLocRefType is matched to NumField1 of a TRACKING_LOCATION parameter, and that
            ' parameter's ID is the value compared with LocationReferenceTypeID.
            sSQL &= " AND TMS_ConsignmentPlanning.LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", eLocRefType, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
            ' The outer brackets keep the OR inside the in test, so a row must be in and must also
            ' have both out flags at 0.
            sSQL &= " AND ((TMS_ConsignmentPlanning.InActualFlag = 1 OR TMS_ConsignmentPlanning.InProposedFlag = 1) "
            sSQL &= "  AND TMS_ConsignmentPlanning.OutActualFlag = 0 AND TMS_ConsignmentPlanning.OutProposedflag = 0) "
            dtvPlanning = typConnection.dbcConnector.GetDataView(sSQL)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvPlanning

    End Function

#End Region


End Class
