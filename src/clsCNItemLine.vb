' Loads, saves and queries consignment item lines held in the TMS_CNItemLine table, and checks
' whether a consignment's items and containers have reached a location. Reads go through
' GetTMS_CNItemLine, which builds a SELECT with GetSQL_TMS_CNItemLine and maps the first row with
' Populate_TMS_CNItemLine; PopulateItemLines maps every item row of one consignment line from a
' multi-table DataSet. SaveCNItemLines updates or inserts each item, and after each insert it
' reads the new identity, writes a TMS_ConsignmentPlanning row and points the matching container
' line at the new ID. Failures go to chlHandler.Err_Handler and come back as False, an empty list
' or a blank object instead of an exception. The GetSQL_ builders only return SQL text, which
' callers run themselves.
Imports ManageParameters
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports CommonLibrary
Imports ClientSpecificInterface.cClientSpecific

''' <summary>
''' Holds only shared functions with no state of their own; each call gets its database connector
''' and error handler from the clsConnectionVars passed in.
''' </summary>
Public Class clsCNItemLine

    ''' <summary>
    ''' Maps row iRow of the view (the first row by default) into a new cls_TMS_CNItemLine. A
    ''' missing view or table is reported using the connector's last error. An iRow past the end
    ''' returns the blank object without any report: with 3 rows and iRow = 3, the test 3 &lt;= 2
    ''' fails and nothing is read.
    ''' </summary>
    Public Shared Function Populate_TMS_CNItemLine(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_CNItemLine
        Dim typTMS_CNItemLine As New cls_TMS_CNItemLine

        Try

            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                ' Both the missing view and the missing table come here, so the reported exception
                ' is whatever the connector last recorded, not something raised in this method.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf iRow <= dtvLines.Count - 1 Then
                With dtvLines(iRow)
                    ' These columns are converted with no null check, so a DBNull in any of them
                    ' throws; the Catch below reports it and the object is returned only partly
                    ' filled.
                    typTMS_CNItemLine.ID = CLng(.Item("ID"))
                    typTMS_CNItemLine.ConsignmentLineID = CLng(.Item("ConsignmentLineID"))
                    typTMS_CNItemLine.ItemNo = CInt(.Item("ItemNo"))
                    typTMS_CNItemLine.Items = CDbl(.Item("Items"))
                    typTMS_CNItemLine.Pallets = CDbl(.Item("Pallets"))
                    typTMS_CNItemLine.PalletSpaces = CDbl(.Item("PalletSpaces"))
                    typTMS_CNItemLine.Weight = CDbl(.Item("Weight"))
                    typTMS_CNItemLine.Cubic = CDbl(.Item("Cubic"))
                    typTMS_CNItemLine.DGWeightValue = CDbl(.Item("DGWeightValue"))
                    typTMS_CNItemLine.Barcode = CStr(.Item("Barcode"))
                    ' When LastScanDate is null the property keeps its default value, and the
                    ' update and insert builders later write that value back through Date2SQL.
                    If IsDBNull(.Item("LastScanDate")) = False Then typTMS_CNItemLine.LastScanDate = CDate(.Item("LastScanDate"))
                    ' A null PODID becomes 0, the same "no POD" value that CheckAllItemsAtLocation
                    ' tests for with ISNULL(PODID,0)=0.
                    If IsDBNull(.Item("PODID")) = False Then
                        typTMS_CNItemLine.PODID = CLng(.Item("PODID"))
                    Else
                        typTMS_CNItemLine.PODID = 0
                    End If

                    typTMS_CNItemLine.CustomerOrderLineID = CLng(.Item("CustomerOrderLineID"))
                    typTMS_CNItemLine.StockOrderLineID = CLng(.Item("StockOrderLineID"))

                    ' These columns are optional because callers pass views from different
                    ' queries. GetSQL_TMS_CNItemLine selects ChildCNItemLineID, Barcode2D and
                    ' ArticleNumber, but it does not select LocationReferenceTypeID.
                    If dtvLines.Table.Columns.Contains("ChildCNItemLineID") Then
                        typTMS_CNItemLine.ChildCNItemLineID = CLng(.Item("ChildCNItemLineID"))
                    End If

                    If dtvLines.Table.Columns.Contains("Barcode2D") Then
                        ' ToString is used here instead of CStr, as on the Barcode line, so a null
                        ' value does not throw.
                        typTMS_CNItemLine.Barcode2D = .Item("Barcode2D").ToString
                    End If

                    If dtvLines.Table.Columns.Contains("ArticleNumber") Then
                        typTMS_CNItemLine.ArticleNumber = .Item("ArticleNumber").ToString
                    End If

                    If dtvLines.Table.Columns.Contains("LocationReferenceTypeID") Then
                        ' Only the LocationReferenceTypeID column is checked, so a view that has
                        ' it must also have LocationReferenceID. These two tracking fields feed
                        ' GetSQL_Insert_ConsPlanning when a new item is saved.
                        If Not IsDBNull(.Item("LocationReferenceTypeID")) Then typTMS_CNItemLine._TrackingLocationTypeID = CLng(.Item("LocationReferenceTypeID"))
                        If Not IsDBNull(.Item("LocationReferenceID")) Then typTMS_CNItemLine._TrackingLocationID = CLng(.Item("LocationReferenceID"))
                    End If

                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNItemLine

    End Function

    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_TMS_CNItemLine through ExecSQL, outside the
    ''' transaction path that SaveCNItemLines uses. It returns the connector's result, and on a
    ''' False result it reports the connector's last error.
    ''' </summary>
    Public Shared Function UpdateTMS_CNItemLine(ByVal typTMS_CNItemLine As cls_TMS_CNItemLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_CNItemLine(typTMS_CNItemLine, typConnection)
            ' If the builder failed it returned an EXEC LogCriticalError statement, and that
            ' statement is what runs here.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Runs a single INSERT. Unlike SaveCNItemLines, it does not read back the identity, so the
    ''' object's ID keeps its old value and no planning row is written.
    ''' </summary>
    Public Shared Function InsertTMS_CNItemLine(ByVal typTMS_CNItemLine As cls_TMS_CNItemLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_CNItemLine(typTMS_CNItemLine, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Saves every item in list order. An ID above 0 means update; any other ID means insert. Each
    ''' new row also gets a planning row, and the first container line that held the item's old
    ''' placeholder ID is given the new ID. A barcode image is stored for any item that has one. The
    ''' first failed step ends the loop and returns False, and items after it are not attempted.
    ''' </summary>
    Public Shared Function SaveCNItemLines(ByVal lstCNItems As List(Of cls_TMS_CNItemLine), ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, ByVal typConsignment As cls_TMS_Consignment) As Boolean

        Try

            Dim bRes As Boolean, sSQL As String = ""
            Dim htPrms As New Hashtable
            ' Makes the BarcodeImage column check run at most once per call, no matter how many
            ' items carry an image.
            Dim bHaveCheckedForImageField As Boolean

            For Each typNewCNItemLine As cls_TMS_CNItemLine In lstCNItems
                If typNewCNItemLine.ID > 0 Then
                    sSQL = GetSQL_Update_TMS_CNItemLine(typNewCNItemLine, typConnection)
                    ' ExecTransaction is used here instead of ExecSQL, so these statements go
                    ' through the connector's transaction handling and not through separate
                    ' executions.
                    bRes = typConnection.dbcConnector.ExecTransaction(sSQL)
                Else
                    ' Holds the item's ID from before the insert, the placeholder that container
                    ' lines may still reference.
                    Dim lTempID As Long

                    sSQL = GetSQL_Insert_TMS_CNItemLine(typNewCNItemLine, typConnection)
                    bRes = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bRes Then
                        lTempID = typNewCNItemLine.ID
                        ' Identity is read straight after the insert and before the planning
                        ' insert runs, so it refers to the new TMS_CNItemLine row. The object's ID
                        ' is overwritten here, and callers see the new value.
                        typNewCNItemLine.ID = typConnection.dbcConnector.Identity
                        ' The planning row stores CNItemLineID, so it can only be built once the
                        ' real ID is known.
                        sSQL = GetSQL_Insert_ConsPlanning(typNewCNItemLine, lConsignmentID, typConnection)
                        bRes = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' Example: an item with ID -2 is inserted as 57, so the first container line
                    ' with CNItemLineID -2 becomes 57. Exit For stops after one match, so only one
                    ' container line per new item is remapped.
                    If bRes AndAlso typConsignment.ContainerLines.Count > 0 Then
                        For Each typContainerLine As cls_TMS_ConsignmentContainer In typConsignment.ContainerLines
                            If typContainerLine.CNItemLineID = lTempID Then
                                typContainerLine.CNItemLineID = typNewCNItemLine.ID
                                Exit For
                            End If
                        Next
                    End If


                End If
                ' Runs for both updated and newly inserted items, after the row exists, because
                ' the image is written by a separate UPDATE keyed on the item's ID.
                If bRes And typNewCNItemLine.BarcodeImage IsNot Nothing Then
                    If bHaveCheckedForImageField = False Then
                        ' COL_LENGTH gives NULL when the table has no such column, and ISNULL
                        ' turns that into 0, so FieldExists > 0 means the column is present.
                        Dim ds As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ISNULL(COL_LENGTH('TMS_CNItemLine','BarcodeImage'),0) AS FieldExists")
                        ' In this file a DatasetIsEmpty result of 0 is treated as "rows returned",
                        ' and that is why Rows(0) is read only in that branch.
                        If typConnection.dbcConnector.DatasetIsEmpty(ds) = 0 AndAlso
                            ds.Tables(0).Rows(0).Item("FieldExists") > 0 Then
                            bHaveCheckedForImageField = True
                        Else
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Barcode image field needed for AusPost barcodes not found.", MsgBoxStyle.Critical)
                            ' The check flag stays False here, but the return at the line with "If
                            ' Not bRes" ends the save at this item anyway.
                            bRes = False
                        End If
                    End If
                    If bRes Then
                        ' The image bytes are sent as a parameter keyed "?" in htPrms, not pasted
                        ' into the SQL text. The same Hashtable is reused, and its key is
                        ' overwritten for each item.
                        sSQL = "UPDATE TMS_CNItemLine SET BarcodeImage = ? WHERE ID = " & typNewCNItemLine.ID
                        htPrms("?") = clsImages.ImageToBytes(typNewCNItemLine.BarcodeImage, eImageDocType.Other, typConnection)
                        bRes = typConnection.dbcConnector.ExecTransaction(sSQL, htPrms)
                    End If
                End If
                If Not bRes Then
                    Return bRes
                End If
            Next

            ' Assigning to the function name sets the return value, which is reached only when
            ' every item has been saved.
            SaveCNItemLines = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            SaveCNItemLines = False
        End Try

    End Function

    Public Shared Function PopulateItemLines(ByVal typConsignmentLine As cls_TMS_ConsignmentLine, ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            If dtvLines.Table.DataSet.Tables.Count < 2 Then
                Return False
            End If
            ' A new DataView is used so that this RowFilter does not change dtvLines or any other
            ' view over the same table.
            Dim dtvItemLines As New DataView(dtvLines.Table.DataSet.Tables(1))
            dtvItemLines.RowFilter = "ConsignmentLineID = " & typConsignmentLine.ID
            For iRow As Integer = 0 To dtvItemLines.Count - 1
                ' Each call maps one filtered row by index. Populate's own column checks decide
                ' which optional fields get filled.
                typConsignmentLine.CNItemLines.Add(clsCNItemLine.Populate_TMS_CNItemLine(dtvItemLines, typConnection, iRow))
            Next

            PopulateItemLines = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            PopulateItemLines = False
        End Try

    End Function

    ''' <summary>
    ''' Builds one INSERT statement with literal values. ID is left to the identity column and PODID
    ''' to the database default. Numbers are concatenated using VB's string conversion, while text
    ''' and dates go through Str2SQL and Date2SQL. If an exception occurs, the result is an EXEC
    ''' LogCriticalError statement, so a caller that runs it executes that procedure and not a
    ''' partial INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNItemLine(ByVal typTMS_CNItemLine As cls_TMS_CNItemLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_CNItemLine = ""
        Try

            Dim sSQL As String = ""
            With typTMS_CNItemLine

                sSQL = " INSERT INTO [TMS_CNItemLine] "
                sSQL = sSQL & " ( "

                '	No need to insert a value into the identity column [ID] 
                sSQL = sSQL & "  [ConsignmentLineID] "
                sSQL = sSQL & ", [ItemNo] "
                sSQL = sSQL & ", [Items] "
                sSQL = sSQL & ", [Pallets] "
                sSQL = sSQL & ", [PalletSpaces] "
                sSQL = sSQL & ", [Weight] "
                sSQL = sSQL & ", [Cubic] "
                sSQL = sSQL & ", [DGWeightValue] "
                sSQL = sSQL & ", [Barcode] "
                sSQL = sSQL & ", [LastScanDate] "
                '	No need to insert a value into the column [PODID]
                sSQL = sSQL & ", [CustomerOrderLineID] "
                sSQL = sSQL & ", [StockOrderLineID] "
                ' The column list and the VALUES list match by position, so a new column must be
                ' added at the same place in both.
                sSQL = sSQL & ", ChildCNItemLineID "
                sSQL = sSQL & ", [Barcode2D] "
                sSQL = sSQL & ", [ArticleNumber] "
                sSQL = sSQL & " ) "

                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  " & .ConsignmentLineID
                sSQL = sSQL & ", " & .ItemNo
                sSQL = sSQL & ", " & .Items
                sSQL = sSQL & ", " & .Pallets
                sSQL = sSQL & ", " & .PalletSpaces
                sSQL = sSQL & ", " & .Weight
                sSQL = sSQL & ", " & .Cubic
                sSQL = sSQL & ", " & .DGWeightValue
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastScanDate)
                sSQL = sSQL & ", " & .CustomerOrderLineID
                sSQL = sSQL & ", " & .StockOrderLineID
                sSQL = sSQL & ", " & .ChildCNItemLineID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Barcode2D)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ArticleNumber)
                sSQL = sSQL & " ) "

            End With

            GetSQL_Insert_TMS_CNItemLine = sSQL

        Catch ex As Exception
            GetSQL_Insert_TMS_CNItemLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function ' GetSQL_Insert_TMS_CNItemLine

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID and PODID with the object's current
    ''' values, using .ID as the key. An object with ID 0 produces WHERE [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNItemLine(ByVal typTMS_CNItemLine As cls_TMS_CNItemLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_CNItemLine = ""
        Try

            Dim sSQL As String = ""
            With typTMS_CNItemLine

                sSQL = " UPDATE [TMS_CNItemLine] "
                sSQL = sSQL & " SET "
                '	You cannot update column [ID] 
                sSQL = sSQL & "  [ConsignmentLineID] = " & .ConsignmentLineID
                sSQL = sSQL & ", [ItemNo] = " & .ItemNo
                sSQL = sSQL & ", [Items] = " & .Items
                sSQL = sSQL & ", [Pallets] = " & .Pallets
                sSQL = sSQL & ", [PalletSpaces] = " & .PalletSpaces
                sSQL = sSQL & ", [Weight] = " & .Weight
                sSQL = sSQL & ", [Cubic] = " & .Cubic
                sSQL = sSQL & ", [DGWeightValue] = " & .DGWeightValue
                sSQL = sSQL & ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL = sSQL & ", [LastScanDate] = " & typConnection.dbcConnector.Date2SQL(.LastScanDate)
                '	No need to update the column [PODID]
                sSQL = sSQL & ", [CustomerOrderLineID] = " & .CustomerOrderLineID
                sSQL = sSQL & ", [StockOrderLineID] = " & .StockOrderLineID
                sSQL = sSQL & ", ChildCNItemLineID = " & .ChildCNItemLineID
                sSQL = sSQL & ", [Barcode2D] = " & typConnection.dbcConnector.Str2SQL(.Barcode2D)
                sSQL = sSQL & ", [ArticleNumber] = " & typConnection.dbcConnector.Str2SQL(.ArticleNumber)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With

            GetSQL_Update_TMS_CNItemLine = sSQL

        Catch ex As Exception
            GetSQL_Update_TMS_CNItemLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns a three-statement batch without running it: it deletes the item line, then any
    ''' planning rows and manifest lines that reference its ID. If an exception occurs, the result
    ''' is the LogCriticalError statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNItemLine(ByVal lCNItemLineID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_CNItemLine = ""
        Try

            Dim sSQL As String = ""

            sSQL = " DELETE " + "[TMS_CNItemLine]" + " WHERE [ID] = " & lCNItemLineID
            'Remove all references
            sSQL &= " DELETE FROM TMS_ConsignmentPlanning WHERE CNItemLineID = " & lCNItemLineID
            sSQL &= " DELETE FROM TMS_ManifestLine WHERE CNItemLineID = " & lCNItemLineID


            GetSQL_Delete_TMS_CNItemLine = sSQL

        Catch ex As Exception
            GetSQL_Delete_TMS_CNItemLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' sCondition is appended as-is after the FROM clause, so it must be a complete clause such as
    ''' " WHERE [ID] = 5", or empty to return all rows. LocationReferenceTypeID is not selected, so
    ''' items loaded this way leave their tracking fields unset.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNItemLine(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_TMS_CNItemLine = ""
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ConsignmentLineID] "
            sSQL = sSQL & ", [ItemNo] "
            sSQL = sSQL & ", [Items] "
            sSQL = sSQL & ", [Pallets] "
            sSQL = sSQL & ", [PalletSpaces] "
            sSQL = sSQL & ", [Weight] "
            sSQL = sSQL & ", [Cubic] "
            sSQL = sSQL & ", [DGWeightValue] "
            sSQL = sSQL & ", [Barcode] "
            sSQL = sSQL & ", [LastScanDate] "
            sSQL = sSQL & ", [PODID] "
            sSQL = sSQL & ", [CustomerOrderLineID] "
            sSQL = sSQL & ", [StockOrderLineID] "
            sSQL = sSQL & ", [ChildCNItemLineID] "
            sSQL = sSQL & ", [Barcode2D] "
            sSQL = sSQL & ", [ArticleNumber] "

            ' No ORDER BY is added, so when the condition matches several rows, the row that
            ' GetTMS_CNItemLine maps depends on the condition given.
            sSQL = sSQL & " FROM [TMS_CNItemLine] " & sCondition

            GetSQL_TMS_CNItemLine = sSQL

        Catch ex As Exception
            GetSQL_TMS_CNItemLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT ... SELECT that has no FROM clause, so it inserts exactly one row of
    ''' constants. That row marks the item as present (InActualFlag 1) at its tracking location,
    ''' with the current server time as LastMovementDate. It uses typCNItemLine.ID, so it must run
    ''' after the new item's identity has been assigned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ConsPlanning(ByVal typCNItemLine As cls_TMS_CNItemLine, ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_ConsPlanning = ""
        Try
            Dim sSQL As String = ""

            sSQL = " INSERT INTO [TMS_ConsignmentPlanning] "
            sSQL &= " ( "

            sSQL &= "  [ConsignmentID] "
            sSQL &= ", [LocationReferenceTypeID] "
            sSQL &= ", [LocationReferenceID] "
            sSQL &= ", [InActualFlag] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [LastMovementDate] "
            sSQL &= ", [CNItemLineID] "
            sSQL &= " )  " & vbNewLine
            sSQL &= " SELECT "
            sSQL &= "  " & lConsignmentID & " AS ConsignmentID "
            ' These values come from Populate_TMS_CNItemLine only when its view had the
            ' LocationReferenceTypeID column; otherwise the fields' defaults are written.
            sSQL &= ", " & typCNItemLine._TrackingLocationTypeID
            sSQL &= ", " & typCNItemLine._TrackingLocationID
            sSQL &= ", " & 1 & " AS InActualFlag "
            ' The status depends on the location type: if the type equals the ID of
            ' TRACKING_LOCATION entry 1, TRACKING_STATUS entry 1 is used; any other type gets
            ' TRACKING_STATUS entry 3.
            If typCNItemLine._TrackingLocationTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 1) Then
                sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1)
            Else
                sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 3)
            End If

            sSQL &= ", GetDate() AS LastMovementDate "
            sSQL &= ", " & typCNItemLine.ID

            GetSQL_Insert_ConsPlanning = sSQL

        Catch ex As Exception
            GetSQL_Insert_ConsPlanning = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Wraps the string overload with a WHERE clause on ID. If no row matches, the blank object
    ''' comes back with no error reported.
    ''' </summary>
    Public Shared Function GetTMS_CNItemLine(ByVal lTMS_CNItemLineID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNItemLine
        Dim typTMS_CNItemLine As New cls_TMS_CNItemLine
        Try

            typTMS_CNItemLine = GetTMS_CNItemLine(" WHERE [ID] = " & lTMS_CNItemLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNItemLine

    End Function

    ''' <summary>
    ''' Fetches rows for the clause and maps only row 0. An empty result gives a blank object,
    ''' because Populate skips an iRow that is past the end. An exception while fetching is
    ''' reported, and the blank object is still returned.
    ''' </summary>
    Public Shared Function GetTMS_CNItemLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNItemLine
        Dim typTMS_CNItemLine As New cls_TMS_CNItemLine
        Try
            Dim sSQL As String = ""

            sSQL = clsCNItemLine.GetSQL_TMS_CNItemLine(sSearchClause, typConnection)

            typTMS_CNItemLine = Populate_TMS_CNItemLine(New DataView(typConnection.dbcConnector.GetDataSet(sSQL).Tables(0)), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNItemLine
    End Function

    Public Shared Function GetConsignmentItems(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvData As New DataView
        Try

            Dim sSQL As String = ""
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdConsignmentItemLine'", typConnection).SQL_Statement
            sSQL = sSQL.Replace("%CONNOTEID%", lConsignmentID)
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            dtvData = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvData

    End Function


    ''' <summary>
    ''' Runs in three stages. If every item line of the consignment has a POD, it returns True at
    ''' once, whatever the location. Otherwise it counts present planning rows (InActualFlag 1) at
    ''' the given location and returns False if there are none. It then returns False if the
    ''' consignment's total item count is above that number. Example: 5 items with 2 lacking a POD,
    ''' and 5 rows present at the depot, gives True; 4 rows gives False.
    ''' </summary>
    Public Shared Function CheckAllItemsAtLocation(ByVal lConsignmentID As Long, ByVal eLocationType As e_LocationReferenceType, ByVal lLocationID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            'Make sure all items have been POd'd
            sSQL = " SELECT COUNT(*) AS UnPODdItems FROM TMS_CNItemLine "
            sSQL &= " LEFT JOIN TMS_ConsignmentLine ON "
            sSQL &= " TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
            sSQL &= " WHERE ISNULL(PODID,0)=0 AND ConsignmentID=" & lConsignmentID
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty results are handled as 0 for rows returned, 1 for no rows, and -1 for
            ' a failed query whose error is read from GetErrorException.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case 0
                    If ds.Tables(0).Rows(0).Item("UnPODdItems") = 0 Then
                        Return True
                    End If
                ' Both an empty result and a nonzero count fall through to the location check
                ' below.
                Case 1
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select 'Number of Unpod'd items in connote 

            ' The enum value is used as the entry number under TRACKING_LOCATION, and the
            ' resulting ID is what LocationReferenceTypeID holds in the planning table.
            Dim lLocationType As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", eLocationType)
            sSQL = "SELECT COUNT(*) AS NumItems FROM TMS_ConsignmentPlanning AS TRK"
            ' CNItemLineID > 0 leaves out planning rows that are not tied to a specific item line.
            sSQL &= " WHERE ConsignmentID = " & lConsignmentID & " AND CNItemLineID > 0 "
            sSQL &= " AND TRK.[InActualFlag] = " & 1 & vbNewLine
            sSQL &= " AND TRK.LocationReferenceTypeID = " & lLocationType
            sSQL &= " AND TRK.LocationReferenceID = " & lLocationID

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim iNumItemsArrived As Integer
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case 0
                    Dim row As DataRow = ds.Tables(0).Rows(0)
                    iNumItemsArrived = gcmlFunction.GetValue(row("NumItems").ToString, -1)
                    If iNumItemsArrived = 0 Then
                        Return False
                    End If
                    row = Nothing
                Case 1
                    'No connotes have arrived
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            ' The total is counted through the consignment lines, so it includes items with a POD
            ' and items without one.
            sSQL = "SELECT COUNT(*) AS NumItems FROM TMS_CNItemLine "
            sSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
            sSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim iTotalItems As Integer
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case 0
                    iTotalItems = gcmlFunction.GetValue(ds.Tables(0).Rows(0)("NumItems").ToString, -1)
                Case 1
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            ' If the count query returned no rows, iTotalItems stays 0, and the check passes
            ' whenever at least one item row was found at the location.
            If iTotalItems > iNumItemsArrived Then
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True only when every container of the consignment has an open planning row at the
    ''' destination depot for its item line. Open means InActualFlag 1 and OutActualFlag 0. The
    ''' inner query finds one such row per container, and the outer query keeps the containers that
    ''' have none. Any remaining row makes the result False.
    ''' </summary>
    Public Shared Function CheckAllContainersAtFinalLocation(ByVal lConsignmentID As Long, ByVal lDestinationDepotID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As New System.Text.StringBuilder

            sSQL.AppendLine("SELECT * FROM (")
            sSQL.AppendLine("SELECT")
            sSQL.AppendLine("	TMS_ConsignmentContainer.ID")
            sSQL.AppendLine("	, (SELECT TOP 1 ID FROM TMS_ConsignmentPlanning ")
            sSQL.AppendLine("	    WHERE ConsignmentID = TMS_ConsignmentContainer.ConsignmentID ")
            sSQL.AppendLine("		AND CNItemLineID = TMS_ConsignmentContainer.CNItemLineID")
            ' The expected location type is chosen per container through its return type
            ' parameter: NumField1 = 1 selects the ID of TRACKING_LOCATION entry 3, and any other
            ' value selects entry 8.
            sSQL.AppendLine("		AND LocationReferenceTypeID = CASE WHEN P_ReturnType.NumField1 = 1 THEN")
            ' These IDs are looked up now and written into the CASE as literal numbers.
            sSQL.AppendLine(clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3))
            sSQL.AppendLine("ELSE ")
            sSQL.AppendLine(clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 8))
            sSQL.AppendLine("END ")
            sSQL.AppendLine("		AND LocationReferenceID = " & lDestinationDepotID)
            sSQL.AppendLine("		AND InActualFlag = 1 AND OutActualFlag = 0) AS FinalLocationID")
            sSQL.AppendLine("FROM TMS_ConsignmentContainer")
            ' Because of the INNER JOIN, a container whose ReturnOffsiteTypeID has no matching
            ' Param row is dropped and cannot make the result False.
            sSQL.AppendLine("INNER JOIN Param AS P_ReturnType ON P_ReturnType.ID = TMS_ConsignmentContainer.ReturnOffsiteTypeID")
            sSQL.AppendLine("WHERE TMS_ConsignmentContainer.ConsignmentID = " & lConsignmentID)
            sSQL.AppendLine(") AS Lines ")
            sSQL.AppendLine("WHERE FinalLocationID IS NULL")

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case 0
                    Return False
                Case 1
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function GetPODList(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim plstPODIDs As New List(Of Long)
        Try
            Dim sSQL As String = ""
            Dim ds As DataSet

            sSQL = " SELECT DISTINCT ISNULL(TMS_CNItemLine.PODID, TMS_Consignment.PODID) AS PODID, TMS_Consignment.ID "
            sSQL &= " FROM "
            sSQL &= "     TMS_Consignment "
            sSQL &= " LEFT JOIN TMS_ConsignmentLine on TMS_ConsignmentLine.ConsignmentID = TMS_Consignment.ID AND TMS_Consignment.PODID = 0 "
            sSQL &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID & " AND (TMS_Consignment.PODID > 0 OR TMS_CNItemLine.PODID > 0) "

            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case 0
                    With ds.Tables(0)
                        For i As Integer = 0 To .Rows.Count - 1
                            ' Val reads the text as a Double, which is then stored as a Long in
                            ' the list.
                            plstPODIDs.Add(Val(.Rows(i).Item("PODID").ToString))
                        Next
                    End With
                Case 1
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return plstPODIDs
    End Function
    ''' <summary>
    ''' Reverse lookup: returns every consignment tied to the POD through one of its item lines or
    ''' through its own PODID column.
    ''' </summary>
    Public Shared Function GetConsignmentListForPODs(ByVal lPODID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim plstConsignmentIDs As New List(Of Long)
        Try
            Dim sSQL As String = ""
            Dim ds As DataSet

            sSQL &= " SELECT DISTINCT ConsignmentID "
            sSQL &= " FROM TMS_CNItemLine "
            sSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
            sSQL &= " WHERE PODID = " & lPODID
            ' UNION removes duplicates, so a consignment linked by both an item POD and its
            ' own PODID appears once in the list.
            sSQL &= " UNION "
            sSQL &= " SELECT ID AS ConsignmentID "
            sSQL &= " FROM TMS_Consignment "
            sSQL &= " WHERE PODID = " & lPODID

            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case 0
                    With ds.Tables(0)
                        For i As Integer = 0 To .Rows.Count - 1
                            plstConsignmentIDs.Add(Val(.Rows(i).Item("ConsignmentID").ToString))
                        Next
                    End With
                Case 1
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return plstConsignmentIDs
    End Function

    ''' <summary>
    ''' Returns the IDs of the consignment's TMS_POP rows that have a signature. With no rows, and
    ''' also after a reported failure, the list is empty.
    ''' </summary>
    Public Shared Function GetPOPList(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim plstPOPs As New List(Of Long)
        Try
            Dim sSQL As String = ""
            Dim ds As DataSet

            sSQL = " SELECT DISTINCT TMS_POP.ID AS POPID"
            sSQL &= " FROM "
            sSQL &= "     TMS_POP "
            sSQL &= " WHERE TMS_POP.ConsignmentID = " & lConsignmentID & " AND TMS_POP.Signature IS NOT NULL "

            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case 0
                    With ds.Tables(0)
                        For i As Integer = 0 To .Rows.Count - 1
                            plstPOPs.Add(Val(.Rows(i).Item("POPID").ToString))
                        Next
                    End With
                Case 1
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return plstPOPs
    End Function

End Class
