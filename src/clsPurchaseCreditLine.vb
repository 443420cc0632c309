' Reads, writes and saves purchase credit lines, and keeps warehouse committed quantities in step
' with them. GetPurchaseCreditLines loads a credit's lines as a DataView from a stored grid
' statement, Populate_PurchaseCreditLine turns one row of that view into a cls_PurchaseCreditLine,
' and PopulatePurchaseCreditLines fills the credit's line array from it. The GetSQL_ functions
' only build SQL text, and callers run it through dbcConnector. SavePurchaseCreditLines drives the
' write path: it rolls back the committed quantities recorded for the credit, then deletes,
' updates or inserts each line with its batch details, and finally reapplies commitments and
' reservations from the rows just saved. Errors go to chlHandler.Err_Handler and become a False,
' empty or LogCriticalError result instead of being thrown.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums.clsICS_Enums

''' <summary>
''' Every member is Shared, so the class keeps no state between calls; each method takes the
''' connection variables it needs as a parameter.
''' </summary>
Public Class clsPurchaseCreditLine

#Region "Get Functions"
    ''' <summary>
    ''' Copies row iRow of the view into a new line object, so callers walk a view by passing each
    ''' index in turn, as PopulatePurchaseCreditLines does. The view must carry OrigProductID,
    ''' ProductCode, ProductDesc and ProductUOMCode as well as the table columns, and
    ''' GetSQL_PurchaseCreditLine does not select those four. Views from GetPurchaseCreditLines come
    ''' from the stored grid statement instead.
    ''' </summary>
    Public Shared Function Populate_PurchaseCreditLine(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars _
                                                       , Optional ByVal iRow As Integer = 0) As cls_PurchaseCreditLine

        Dim typPurchaseCreditLine = New cls_PurchaseCreditLine

        Try

            ' A missing view or table is reported using the connector's last error exception, and
            ' the blank line object is still returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' If iRow is past the end, for example 3 on a view of 3 rows, nothing is copied
                ' and the caller gets a freshly constructed, unfilled line object rather than an
                ' error.
                If dtvLines.Count > iRow Then
                    With dtvLines.Item(iRow)

                        ' Columns read through ToString turn a DBNull into an empty string. The
                        ' other columns are assigned as they stand, so a DBNull in one of them
                        ' fails the conversion and ends up in the Catch below.
                        typPurchaseCreditLine.ID = .Item("ID")
                        typPurchaseCreditLine.LineNumber = .Item("LineNumber").ToString
                        typPurchaseCreditLine.PurchaseCreditID = .Item("PurchaseCreditID")
                        typPurchaseCreditLine.ProductID = .Item("ProductID")
                        typPurchaseCreditLine.ProductUOMID = .Item("ProductUOMID")
                        typPurchaseCreditLine.PurchaseCategoryID = .Item("PurchaseCategoryID")
                        typPurchaseCreditLine.QtyCredited = .Item("QtyCredited")
                        typPurchaseCreditLine.SOHQtyCredited = .Item("SOHQtyCredited")
                        typPurchaseCreditLine.QtyDespatched = .Item("QtyDespatched")
                        typPurchaseCreditLine.SOHQtyDespatched = .Item("SOHQtyDespatched")
                        typPurchaseCreditLine.UnitCost = .Item("UnitCost")
                        typPurchaseCreditLine.LineExtendedCost = .Item("LineExtendedCost")
                        typPurchaseCreditLine.Tax = .Item("Tax")
                        typPurchaseCreditLine.LineTotal = .Item("LineTotal")
                        typPurchaseCreditLine.TaxID = .Item("TaxID")
                        typPurchaseCreditLine.Notes = .Item("Notes").ToString
                        typPurchaseCreditLine.ManualPrice = .Item("ManualPrice")
                        ' _OrigProductID is what SavePurchaseCreditLines tests later (greater than
                        ' zero) to choose an UPDATE over an INSERT, so lines loaded here are
                        ' treated as existing rows.
                        typPurchaseCreditLine._OrigProductID = .Item("OrigProductID")
                        typPurchaseCreditLine._ProductCode = .Item("ProductCode").ToString
                        typPurchaseCreditLine._ProductDesc = .Item("ProductDesc").ToString
                        typPurchaseCreditLine._ProductUOMCode = .Item("ProductUOMCode").ToString

                    End With
                End If
            End If

        Catch ex As Exception
            ' Fields copied before the failing column keep their values, so the returned object
            ' can be partly filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseCreditLine

    End Function

    ''' <summary>
    ''' Replaces the credit's line array with one object per row returned for the credit's ID. The
    ''' array index matches the view row index. If the view or its table is missing, the method
    ''' exits before the ReDim and the existing array is left as it was.
    ''' </summary>
    Public Shared Sub PopulatePurchaseCreditLines(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars)

        'Variables
        Dim dtvPurchaseCreditLines As DataView
        Dim typPurchaseCreditLine As cls_PurchaseCreditLine
        Dim iCount As Integer

        ' With zero rows the ReDim gives the bounds 0 To -1, which is an empty array, and the loop
        ' body never runs.
        Try

            'Get PurchaseCreditLines 
            dtvPurchaseCreditLines = GetPurchaseCreditLines(typPurchaseCredit.ID, typConnection)

            'Check we have PurchaseCreditLines
            If dtvPurchaseCreditLines Is Nothing OrElse dtvPurchaseCreditLines.Table Is Nothing = True Then Exit Sub

            'Redim PurchaseCreditLines
            ReDim typPurchaseCredit.PurchaseCreditLines(0 To dtvPurchaseCreditLines.Count - 1)

            'Loop through PurchaseCreditLines 
            For iCount = 0 To dtvPurchaseCreditLines.Count - 1

                'Populate PurchaseCreditLine 
                typPurchaseCreditLine = Populate_PurchaseCreditLine(dtvPurchaseCreditLines, typConnection, iCount)

                'Add PurchaseCreditLine to array
                typPurchaseCredit.PurchaseCreditLines(iCount) = typPurchaseCreditLine

            Next iCount

        Catch ex As Exception
            ' An exception part way through leaves the array at its new size, with the slots after
            ' the failing row still empty.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' Builds the UPDATE with GetSQL_Update_PurchaseCreditLine and runs it with ExecSQL, outside
    ''' any transaction. This differs from SavePurchaseCreditLines, which uses ExecTransaction.
    ''' </summary>
    Public Shared Function UpdatePurchaseCreditLine(ByVal typPurchaseCreditLine As cls_PurchaseCreditLine, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bUpdatePurchaseCreditLine As Boolean = False

        Try

            'Variables
            Dim sSQLCommand As String = ""

            'get sql command
            sSQLCommand = GetSQL_Update_PurchaseCreditLine(typPurchaseCreditLine, typConnection)

            'update
            bUpdatePurchaseCreditLine = typConnection.dbcConnector.ExecSQL(sSQLCommand)

            ' A False from ExecSQL is reported with the connector's stored error exception,
            ' because no .NET exception exists at this point.
            If bUpdatePurchaseCreditLine = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdatePurchaseCreditLine

    End Function

#End Region

#Region "Insert Function"

    ''' <summary>
    ''' Same pattern as UpdatePurchaseCreditLine with the INSERT statement. It does not read back
    ''' the new identity, so the line's ID is left unchanged.
    ''' </summary>
    Public Shared Function InsertPurchaseCreditLine(ByVal typPurchaseCreditLine As cls_PurchaseCreditLine, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bInsertPurchaseCreditLine As Boolean = False

        Try

            'Variables
            Dim sSQLCommand As String = ""

            'get sql command
            sSQLCommand = GetSQL_Insert_PurchaseCreditLine(typPurchaseCreditLine, typConnection)

            'execute
            bInsertPurchaseCreditLine = typConnection.dbcConnector.ExecSQL(sSQLCommand)

            'check
            If bInsertPurchaseCreditLine = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bInsertPurchaseCreditLine

    End Function

#End Region

#Region "Get SQLs"
    ''' <summary>
    ''' The column list leaves out ID, so the database assigns it. The VALUES list must stay in the
    ''' same order as the column list, field for field, or values land in the wrong columns.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseCreditLine(ByVal typPurchaseCreditLine As cls_PurchaseCreditLine, _
                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQLCommand As String = ""

        Try
            With typPurchaseCreditLine

                sSQLCommand = " INSERT INTO [PurchaseCreditLine] "
                sSQLCommand += " ( "
                sSQLCommand += "  [LineNumber] "
                sSQLCommand += ", [PurchaseCreditID] "
                sSQLCommand += ", [ProductID] "
                sSQLCommand += ", [ProductUOMID] "
                sSQLCommand += ", [PurchaseCategoryID] "
                sSQLCommand += ", [QtyCredited] "
                sSQLCommand += ", [SOHQtyCredited] "
                sSQLCommand += ", [QtyDespatched] "
                sSQLCommand += ", [SOHQtyDespatched] "
                sSQLCommand += ", [UnitCost] "
                sSQLCommand += ", [LineExtendedCost] "
                sSQLCommand += ", [Tax] "
                sSQLCommand += ", [LineTotal] "
                sSQLCommand += ", [TaxID] "
                sSQLCommand += ", [Notes] "
                sSQLCommand += ", [ManualPrice] "
                sSQLCommand += " ) "
                sSQLCommand += " VALUES "
                sSQLCommand += " ( "
                ' Only LineNumber and Notes go through Str2SQL. Every other field is a number or
                ' flag concatenated directly into the text.
                sSQLCommand += "  " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQLCommand += ", " & .PurchaseCreditID
                sSQLCommand += ", " & .ProductID
                sSQLCommand += ", " & .ProductUOMID
                sSQLCommand += ", " & .PurchaseCategoryID
                sSQLCommand += ", " & .QtyCredited
                sSQLCommand += ", " & .SOHQtyCredited
                sSQLCommand += ", " & .QtyDespatched
                sSQLCommand += ", " & .SOHQtyDespatched
                sSQLCommand += ", " & .UnitCost
                sSQLCommand += ", " & .LineExtendedCost
                sSQLCommand += ", " & .Tax
                sSQLCommand += ", " & .LineTotal
                sSQLCommand += ", " & .TaxID
                sSQLCommand += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQLCommand += ", " & .ManualPrice
                sSQLCommand += " ) "

            End With

        Catch ex As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure naming this
            ' method, in place of a half-built INSERT, so executing the result does not run
            ' partial SQL.
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLCommand

    End Function

    ''' <summary>
    ''' Writes every editable column back to the row with the line's ID. The values come straight
    ''' from the object, so a field that was never loaded or set is written over the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseCreditLine(ByVal typPurchaseCreditLine As cls_PurchaseCreditLine _
            , ByVal typConnection As clsConnectionVars) As String

        Dim sSQLCommand As String = ""

        Try
            With typPurchaseCreditLine

                sSQLCommand = " UPDATE [PurchaseCreditLine] "
                sSQLCommand += " SET "
                sSQLCommand += "  [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQLCommand += ", [PurchaseCreditID] = " & .PurchaseCreditID
                sSQLCommand += ", [ProductID] = " & .ProductID
                sSQLCommand += ", [ProductUOMID] = " & .ProductUOMID
                sSQLCommand += ", [PurchaseCategoryID] = " & .PurchaseCategoryID
                sSQLCommand += ", [QtyCredited] = " & .QtyCredited
                sSQLCommand += ", [SOHQtyCredited] = " & .SOHQtyCredited
                sSQLCommand += ", [QtyDespatched] = " & .QtyDespatched
                sSQLCommand += ", [SOHQtyDespatched] = " & .SOHQtyDespatched
                sSQLCommand += ", [UnitCost] = " & .UnitCost
                sSQLCommand += ", [LineExtendedCost] = " & .LineExtendedCost
                sSQLCommand += ", [Tax] = " & .Tax
                sSQLCommand += ", [LineTotal] = " & .LineTotal
                sSQLCommand += ", [TaxID] = " & .TaxID
                sSQLCommand += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQLCommand += ", [ManualPrice] = " & .ManualPrice
                ' An ID that matches no row makes the UPDATE affect nothing rather than fail.
                sSQLCommand += " WHERE [ID] = " & .ID

            End With

        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLCommand

    End Function

    ''' <summary>
    ''' Builds a single-row delete by primary key. "DELETE [table]" without FROM is accepted by SQL
    ''' Server.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseCreditLine(ByVal lPurchaseCreditLineID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLCommand = ""

        Try
            sSQLCommand = " DELETE [PurchaseCreditLine] "
            sSQLCommand += " WHERE "
            sSQLCommand += " [ID] = " & lPurchaseCreditLineID
        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLCommand

    End Function

    ''' <summary>
    ''' Selects the stored line columns, with no joins, from PurchaseCreditLine.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseCreditLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQLCommand = ""

        Try
            sSQLCommand = " SELECT "
            sSQLCommand += "  [ID] "
            sSQLCommand += ", [LineNumber] "
            sSQLCommand += ", [PurchaseCreditID] "
            sSQLCommand += ", [ProductID] "
            sSQLCommand += ", [ProductDesc] "
            sSQLCommand += ", [ProductUOMID] "
            sSQLCommand += ", [PurchaseCategoryID] "
            sSQLCommand += ", [QtyCredited] "
            sSQLCommand += ", [SOHQtyCredited] "
            sSQLCommand += ", [QtyDespatched] "
            sSQLCommand += ", [SOHQtyDespatched] "
            sSQLCommand += ", [UnitCost] "
            sSQLCommand += ", [LineExtendedCost] "
            sSQLCommand += ", [Tax] "
            sSQLCommand += ", [LineTotal] "
            sSQLCommand += ", [TaxID] "
            sSQLCommand += ", [Notes] "
            sSQLCommand += ", [ManualPrice] "

            sSQLCommand += " FROM [PurchaseCreditLine] "
            ' sCondition is appended verbatim after the FROM clause, which ends in a space, so a
            ' value such as "WHERE [PurchaseCreditID] = 5" can be passed as is. An empty condition
            ' returns every line.
            sSQLCommand += sCondition

        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLCommand

    End Function

    ''' <summary>
    ''' Returns, without executing, a batch of statements that subtracts the credit's stored
    ''' quantities from committed stock. It can also delete the lines and appends the batch-detail
    ''' rollbacks and, when allowed, the reservation rollbacks. SavePurchaseCreditLines runs it in
    ''' one transaction before the lines are rewritten.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitments(ByVal lPurchaseCreditID As Long, ByVal lOrigStatusID As Long, ByVal typConnection As clsConnectionVars, Optional bDoNotDelete As Boolean = False, Optional bDeleteLines As Boolean = False) As String
        Dim sQry As String = ""

        Try
            'Variables
            Dim sQtyField As String = ""

            ' The quantity column depends on the status the credit had when it was loaded.
            ' PickJobGenerated or Despatched uses SOHQtyDespatched, and any other status uses
            ' SOHQtyCredited. The same column is passed on to the batch-detail statements.
            If lOrigStatusID = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.PickJobGenerated, typConnection) Or lOrigStatusID = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Despatched, typConnection) Then
                sQtyField = "[SOHQtyDespatched]"
            Else
                sQtyField = "[SOHQtyCredited]"
            End If

            'revert committed quantities
            'get commitments
            sQry += "  UPDATE "
            sQry += " [WMS_ProdWH] " & vbNewLine
            ' The subquery sums the chosen column per product and warehouse across all lines of
            ' the credit. For example, two lines for product 7 in warehouse 3 with 10 and 5 in the
            ' chosen column become one row of 15, and CommittedQty for that product, warehouse and
            ' principal -1 drops by 15.
            sQry += "     SET [CommittedQty] = [CommittedQty] - [PurchaseCreditLine]." & sQtyField & vbNewLine
            sQry += " FROM " & vbNewLine
            sQry += "  ( [WMS_ProdWH] " & vbNewLine
            sQry += "    INNER JOIN " & vbNewLine
            sQry += "        ( SELECT " & vbNewLine
            sQry += "              Sum([PurchaseCreditLine]." & sQtyField & ") AS " & sQtyField & vbNewLine
            sQry += " 	         , [PurchaseCreditLine].[ProductID] " & vbNewLine
            sQry += "            , [PurchaseCredit].[WarehouseID] " & vbNewLine
            ' The principal is the literal -1, so only WMS_ProdWH rows with PrincipalID -1 match
            ' the join.
            sQry += "            , " & -1 & " AS [PrincipalID] " & vbNewLine
            sQry += "          FROM  [PurchaseCreditLine] " & vbNewLine
            sQry += "          INNER JOIN [PurchaseCredit] ON [PurchaseCredit].[ID] = [PurchaseCreditLine].[PurchaseCreditID] " & vbNewLine
            sQry += " 		   WHERE [PurchaseCreditLine].[PurchaseCreditID] = " & lPurchaseCreditID & vbNewLine
            sQry += " 		   GROUP BY [ProductID], [WarehouseID], [PrincipalID] " & vbNewLine
            sQry += " 	     ) AS [PurchaseCreditLine] " & vbNewLine
            sQry += "  	    ON " & vbNewLine
            sQry += "  	    ( " & vbNewLine
            sQry += "  		       [WMS_ProdWH].[PrincipalID] = [PurchaseCreditLine].[PrincipalID] " & vbNewLine
            sQry += "  		   AND [WMS_ProdWH].[WarehouseID] = [PurchaseCreditLine].[WarehouseID]" & vbNewLine
            sQry += "  		   AND [WMS_ProdWH].[ProductID] = [PurchaseCreditLine].[ProductID] " & vbNewLine
            sQry += "       ) " & vbNewLine
            sQry += "  ) " & vbNewLine

            'Rollback batch based commitments
            sQry += "  UPDATE "
            ' The second UPDATE applies the same sums to WMS_ProdWHBatch, but only to the row with
            ' an empty Serial_Batch and no use-by or manufacture date. Batch-specific rows are
            ' left to clsPurchaseCreditBatchDetail.
            sQry += " [WMS_ProdWHBatch] " & vbNewLine
            sQry += "     SET [CommittedQty] = [CommittedQty] - [PurchaseCreditLine]." & sQtyField & vbNewLine
            sQry += " FROM " & vbNewLine
            sQry += "  ( " & vbNewLine
            sQry += "       [WMS_ProdWHBatch] " & vbNewLine
            sQry += "   	INNER JOIN " & vbNewLine
            sQry += "        ( SELECT " & vbNewLine
            sQry += "              Sum([PurchaseCreditLine]." & sQtyField & ") AS " & sQtyField & vbNewLine
            sQry += "            , PurchaseCreditLine.ProductID " & vbNewLine
            sQry += "            , PurchaseCredit.WarehouseID " & vbNewLine
            sQry += "            , " & -1 & " AS PrincipalID " & vbNewLine
            sQry += "          FROM  [PurchaseCreditLine] " & vbNewLine
            sQry += "          INNER JOIN [PurchaseCredit] ON [PurchaseCredit].[ID] = [PurchaseCreditLine].[PurchaseCreditID] " & vbNewLine
            sQry += " 		   WHERE [PurchaseCreditLine].[PurchaseCreditID] = " & lPurchaseCreditID & vbNewLine
            sQry += "          GROUP BY [ProductID], [WarehouseID], [PrincipalID] " & vbNewLine
            sQry += " 	     ) AS [PurchaseCreditLine] " & vbNewLine
            sQry += "  	    ON ( " & vbNewLine
            sQry += "              [WMS_ProdWHBatch].[PrincipalID] = [PurchaseCreditLine].[PrincipalID] " & vbNewLine
            sQry += "          AND [WMS_ProdWHBatch].[ProductID] = [PurchaseCreditLine].[ProductID] " & vbNewLine
            sQry += "          AND [WMS_ProdWHBatch].[WarehouseID] = [PurchaseCreditLine].[WarehouseID] " & vbNewLine
            ' A product with no such unbatched row gets no match from this join, so this statement
            ' adjusts nothing for it.
            sQry += "          AND [WMS_ProdWHBatch].[Serial_Batch] = '' " & vbNewLine
            sQry += "          AND [WMS_ProdWHBatch].[UseByDate] IS NULL " & vbNewLine
            sQry += "          AND [WMS_ProdWHBatch].[MfgDate] IS NULL "
            sQry += "       ) " & vbNewLine
            sQry += "  ) " & vbNewLine


            'Rollback Line at this stage
            If bDeleteLines = True Then
                ' The delete is placed after both commitment updates, because those updates read
                ' the lines being removed. It comes before the batch-detail statements.
                sQry += " DELETE FROM PurchaseCreditLine WHERE PurchaseCreditID = " & lPurchaseCreditID & vbNewLine
            End If

            ''Rollback BatchDetailLines
            sQry += clsPurchaseCreditBatchDetail.GetSQL_RollbackCommitments(lPurchaseCreditID, sQtyField, typConnection) & vbNewLine


            'Rollback Reservations 
            If Not lOrigStatusID = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Despatched, typConnection) Then
                ' Reservations are rolled back for every original status except Despatched, and
                ' bDoNotDelete is passed through to the batch-detail builder.
                sQry += clsPurchaseCreditBatchDetail.GetSQL_RollbackReservations(lPurchaseCreditID, sQtyField, bDoNotDelete, typConnection) & vbNewLine
            End If
            '==================================================================


        Catch ex As Exception
            sQry = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sQry
    End Function

    ''' <summary>
    ''' Adds the credit's current stored quantities back onto committed stock and executes the
    ''' result at once in one transaction, returning its outcome. SavePurchaseCreditLines calls it
    ''' after the lines are saved, so the amounts come from the rows just written.
    ''' </summary>
    Public Shared Function ReApplyCommitments(ByVal lPurchaseCreditID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ReApplyCommitments = False

        Try
            'Variables
            Dim sCommit = ""
            ' Together with the earlier rollback this gives a net change. If a stored line had 10
            ' in the chosen column and is saved as 6, the rollback subtracts 10 and this adds 6,
            ' leaving CommittedQty 4 lower.
            Dim sQtyField = ""

            'Which QtyFieldToUse
            If lStatusID = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.PickJobGenerated, typConnection) Then
                ' Only PickJobGenerated selects SOHQtyDespatched here. Unlike the rollback, a
                ' Despatched status falls through to SOHQtyCredited. The status passed in is the
                ' credit's current one, not the original one.
                sQtyField = "[SOHQtyDespatched]"
            Else
                sQtyField = "[SOHQtyCredited]"
            End If

            ''Commitments
            sCommit += " UPDATE [WMS_ProdWH] " & vbNewLine
            sCommit += "     SET [CommittedQty] = [CommittedQty] + [PurchaseCreditLine]." & sQtyField & vbNewLine
            sCommit += " FROM [WMS_ProdWH] " & vbNewLine
            sCommit += " INNER JOIN " & vbNewLine
            sCommit += " ( SELECT " & vbNewLine
            sCommit += "       Sum([PurchaseCreditLine]." & sQtyField & ") AS " & sQtyField & vbNewLine
            sCommit += "     , [PurchaseCreditLine].[ProductID] " & vbNewLine
            sCommit += "     , PurchaseCredit.WarehouseID " & vbNewLine
            sCommit += "     , " & -1 & " AS [PrincipalID] " & vbNewLine
            sCommit += "   FROM [PurchaseCreditLine] " & vbNewLine
            sCommit += "   INNER JOIN [PurchaseCredit] ON [PurchaseCredit].[ID] = [PurchaseCreditLine].[PurchaseCreditID] " & vbNewLine
            sCommit += " 	WHERE [PurchaseCreditLine].[PurchaseCreditID] = " & lPurchaseCreditID & vbNewLine
            ' Grouping is by product and warehouse only. PrincipalID is the constant -1 on every
            ' row, so each product/warehouse pair still yields one summed row.
            sCommit += " 	GROUP BY [ProductID], [WarehouseID] " & vbNewLine
            sCommit += " ) AS [PurchaseCreditLine] " & vbNewLine
            sCommit += " ON ( " & vbNewLine
            sCommit += "  	   [WMS_ProdWH].[PrincipalID] = [PurchaseCreditLine].[PrincipalID] " & vbNewLine
            sCommit += "  AND [WMS_ProdWH].[WarehouseID] = [PurchaseCreditLine].[WarehouseID] " & vbNewLine
            sCommit += "  AND [WMS_ProdWH].[ProductID] = [PurchaseCreditLine].[ProductID] " & vbNewLine
            sCommit += " ) " & vbNewLine

            ''Commitments BatchBased
            sCommit += " UPDATE [WMS_ProdWHBatch] " & vbNewLine
            sCommit += "     SET [CommittedQty] = [CommittedQty] + [PurchaseCreditLine]." & sQtyField & vbNewLine
            sCommit += " FROM [WMS_ProdWHBatch] " & vbNewLine
            sCommit += " INNER JOIN " & vbNewLine
            sCommit += " ( SELECT " & vbNewLine
            sCommit += "       Sum([PurchaseCreditLine]." & sQtyField & ") AS " & sQtyField & vbNewLine
            sCommit += "     , PurchaseCredit.WarehouseID " & vbNewLine
            sCommit += "     , [PurchaseCreditLine].ProductID " & vbNewLine
            sCommit += "     , " & -1 & " AS PrincipalID " & vbNewLine
            sCommit += "   FROM [PurchaseCreditLine] " & vbNewLine
            sCommit += "   INNER JOIN [PurchaseCredit] ON [PurchaseCredit].[ID] = [PurchaseCreditLine].[PurchaseCreditID] " & vbNewLine
            sCommit += " 	WHERE [PurchaseCreditLine].[PurchaseCreditID] = " & lPurchaseCreditID & vbNewLine
            sCommit += "   GROUP BY [ProductID], WarehouseID " & vbNewLine
            sCommit += " ) AS [PurchaseCreditLine]"
            sCommit += " ON "
            sCommit += " ( " & vbNewLine
            sCommit += "  	    [WMS_ProdWHBatch].[PrincipalID] = [PurchaseCreditLine].[PrincipalID] " & vbNewLine
            sCommit += "  	AND [WMS_ProdWHBatch].[ProductID] = [PurchaseCreditLine].[ProductID] " & vbNewLine
            sCommit += "  	AND [WMS_ProdWHBatch].[WarehouseID] = [PurchaseCreditLine].[WarehouseID] " & vbNewLine
            sCommit += "  	AND [WMS_ProdWHBatch].[Serial_Batch] = '' " & vbNewLine
            sCommit += "   AND [WMS_ProdWHBatch].[UseByDate] IS NULL " & vbNewLine
            sCommit += "   AND [WMS_ProdWHBatch].[MfgDate] IS NULL " & vbNewLine
            sCommit += " ) " & vbNewLine

            ' The batch-detail commitment statements are appended to the same string, so all three
            ' updates succeed or fail together in the single ExecTransaction call.
            sCommit += clsPurchaseCreditBatchDetail.GetSQL_ReApplyCommitments(lPurchaseCreditID, sQtyField, typConnection)

            'Exec Transactional SQL that takes place next
            ReApplyCommitments = typConnection.dbcConnector.ExecTransaction(sCommit)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ReApplyCommitments = False
        End Try
    End Function

#End Region

#Region "Datasets"
    ''' <summary>
    ''' Loads a credit's lines through the SQL stored under the grid name grdPurchaseCreditProduct,
    ''' not through GetSQL_PurchaseCreditLine. The rows it returns therefore carry whatever extra
    ''' columns that statement selects. Nothing is returned if the load reports an error or throws.
    ''' </summary>
    Public Shared Function GetPurchaseCreditLines(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As DataView

        Dim dtvLines As DataView = Nothing

        Try

            'Variables
            Dim sSQLCommand As String = ""
            Dim dsResults As DataSet

            'Get sql for lines
            sSQLCommand = clsGridInfo.GetSQLStatement("WHERE Name = 'grdPurchaseCreditProduct'", typConnection).SQL_Statement
            ' The stored statement is expected to contain the %PurchaseCreditID% and %LangID%
            ' placeholders. Any that are missing are simply left unchanged by Replace.
            sSQLCommand = sSQLCommand.Replace("%PurchaseCreditID%", lPurchaseCreditID)
            sSQLCommand = sSQLCommand.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            'Get Dataset 
            dsResults = typConnection.dbcConnector.GetDataSet(sSQLCommand)

            ' Only an Error result counts as failure, so a credit with no lines still produces a
            ' view over an empty table that new rows can be added to.
            If typConnection.dbcConnector.DatasetIsEmpty(dsResults) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                'This function always defaults the first element in the specified dataset
                Mod_GlobalVariables.gcmlFunction.SetDefault(dsResults)

                'Set the ID as an Auto Increment starting with the date in ticks
                'This way the ID will be unique for each line added 
                'NOTE: This is only for a NEW Dataset
                dsResults.Tables(0).Columns("ID").DefaultValue = Nothing
                ' The ID default is cleared so that auto-increment supplies it. Rows added to the
                ' view then get IDs counting up by one from the current tick count: with a seed of
                ' T, the first new row gets T and the next T+1.
                dsResults.Tables(0).Columns("ID").AutoIncrement = True
                dsResults.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks

                'Set the returned dataset as the dataview to be returned
                dtvLines = New DataView(dsResults.Tables(0))

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvLines
    End Function

#End Region

#Region "Save Functions"

    'returns true if it Saves all the lines successfully 
    'returns false if one or more lines fail to save 
    Public Shared Function SavePurchaseCreditLines(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars _
                               , Optional ByVal bPickingSlip As Boolean = False, Optional ByVal bDespatch As Boolean = False _
                               , Optional ByVal bFinancialOnly As Boolean = False) As Boolean

        ' Setting the function name to False is what the Exit Function statements below return.
        ' The Return statements instead return bSavedOK.
        SavePurchaseCreditLines = False

        'Variables
        Dim iCount As Integer
        Dim iBatchLines As Integer
        Dim sSQLCommand As String = ""
        Dim bSavedOK As Boolean

        Try

            'Loop through PurchaseCredit Lines 
            If bFinancialOnly = True Then

                'If this is a Financial Commit ONLY then just update the Lines that are relevant (transfer the orig values to the new lines)

                For iCount = 0 To typPurchaseCredit.PurchaseCreditLines.Length - 1

                    ' The financial-only path stops at the first line whose ID is zero, so later
                    ' lines are not updated. If the first line already has no ID, the loop ends at
                    ' once and bSavedOK is still False.
                    If typPurchaseCredit.PurchaseCreditLines(iCount).ID = Nothing Then Exit For
                    typPurchaseCredit.PurchaseCreditLines(iCount).PurchaseCreditID = typPurchaseCredit.ID

                    'Update Existing PurchaseCredit Lines 
                    sSQLCommand = GetSQL_Update_PurchaseCreditLine(typPurchaseCredit.PurchaseCreditLines(iCount), typConnection)

                    'Execute 
                    bSavedOK = typConnection.dbcConnector.ExecTransaction(sSQLCommand)

                    'If at any stage committed fails then exist
                    If bSavedOK = False Then Exit For

                Next iCount

                ' Nothing else runs on this path: commitments, deletions, inserts and batch
                ' details are left untouched.
                Return bSavedOK    ' <<<<<<<<<<<<<<<<<<<<<< Get out now!

            End If

            ' The rollback uses the credit's original status, while the reapply at the end uses
            ' its current status. This lets the subtracted and re-added quantities come from
            ' different columns when the status has changed.
            sSQLCommand = GetSQL_RollbackCommitments(typPurchaseCredit.ID, typPurchaseCredit._OrigStatusID, typConnection)

            bSavedOK = typConnection.dbcConnector.ExecTransaction(sSQLCommand)
            ' If the rollback transaction fails, the function returns False before any line is
            ' touched.
            If bSavedOK = False Then Exit Function


            'Loop through PurchaseCredit Lines...Save the PurchaseCredit 
            If typPurchaseCredit.PurchaseCreditLines Is Nothing Then Exit Function

            For iCount = 0 To typPurchaseCredit.PurchaseCreditLines.Length - 1

                'Get PurchaseCredit Line
                With typPurchaseCredit.PurchaseCreditLines(iCount)

                    ' A line flagged for deletion is removed by its ID and skips the conversion,
                    ' save and batch-detail steps through the Skip label. A failed delete leaves
                    ' the loop.
                    If ._IsDeleted = True Then
                        'Has been Flagged for deletion, delete now
                        sSQLCommand = GetSQL_Delete_PurchaseCreditLine(.ID, typConnection)

                        'Execute 
                        bSavedOK = typConnection.dbcConnector.ExecTransaction(sSQLCommand)

                        If bSavedOK = True Then
                            GoTo Skip
                        Else
                            Exit For
                        End If

                    End If

                    ' The parent ID is stamped onto every kept line, so lines created before the
                    ' credit had an ID are linked to it before the insert.
                    .PurchaseCreditID = typPurchaseCredit.ID


                    Dim typProdAltUOM As New cls_ProdAltUOM

                    ' The line's unit of measure supplies the conversion factor used to express
                    ' quantities in stock-on-hand units.
                    typProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)

                    ' For example, 3 credited in a unit with ConversionQty 12 stores 36 in
                    ' SOHQtyCredited. These SOH columns are what the commitment statements sum.
                    .SOHQtyCredited = .QtyCredited * typProdAltUOM.ConversionQty
                    .SOHQtyDespatched = .QtyDespatched * typProdAltUOM.ConversionQty

                    ' Lines loaded from the database have an original product ID above zero and
                    ' are updated by ID. New lines are inserted instead.
                    If ._OrigProductID > 0 Then

                        'Update Existing PurchaseCredit Line 
                        sSQLCommand = GetSQL_Update_PurchaseCreditLine(typPurchaseCredit.PurchaseCreditLines(iCount), typConnection)

                        'Execute 
                        bSavedOK = typConnection.dbcConnector.ExecTransaction(sSQLCommand)

                        If bSavedOK = False Then Exit Function

                    Else

                        'Insert New PurchaseCredit Lines 
                        sSQLCommand = GetSQL_Insert_PurchaseCreditLine(typPurchaseCredit.PurchaseCreditLines(iCount), typConnection)

                        'Execute 
                        bSavedOK = typConnection.dbcConnector.ExecTransaction(sSQLCommand)

                        ' The identity from the insert replaces the temporary ID. This must happen
                        ' before the batch-detail loop below, which copies .ID onto each batch
                        ' row.
                        If bSavedOK = True Then
                            'Get ID of the order line just added 
                            .ID = typConnection.dbcConnector.Identity
                        Else
                            'If at any stage committed fails then exist
                            Exit For
                        End If

                    End If

                    'Save/Insert/Update the PurchaseCreditBatchDetails
                    For iBatchLines = 0 To .BatchDetailLines.Count - 1
                        ' Each batch detail is stamped with its parent line and credit so that
                        ' SaveBatchDetails, which receives the whole credit and the line index,
                        ' writes rows linked to the saved line.
                        .BatchDetailLines(iBatchLines).PurchaseCreditLineID = .ID
                        .BatchDetailLines(iBatchLines).PurchaseCreditID = typPurchaseCredit.ID
                    Next iBatchLines

                    'Save whether an update or insert 
                    bSavedOK = clsPurchaseCreditBatchDetail.SaveBatchDetails(typPurchaseCredit, iCount, typConnection)

                    'If at any stage committed fails then exist
                    If bSavedOK = False Then Exit For

Skip:
                End With

            Next iCount


            With typPurchaseCredit
                ' Commitments and reservations are rebuilt only when the credit is not a despatch.
                ' In a despatch, the quantities removed by the rollback at the start stay removed.
                If Not ._IsDespatch Then
                    'ReApply Commitments
                    bSavedOK = ReApplyCommitments(typPurchaseCredit.ID, typPurchaseCredit.StatusID, typConnection)
                    ' Reservations are updated only if reapplying commitments succeeded. The
                    ' function returns the result of whichever of the two ran last.
                    If bSavedOK Then
                        'Need to re-reserve
                        bSavedOK = UpdateReservations(typPurchaseCredit.PrincipalID, typPurchaseCredit.WarehouseID, typPurchaseCredit.PurchaseCreditLines, typPurchaseCredit.StatusID, typConnection)

                    End If
                End If
            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSavedOK

    End Function

    ''' <summary>
    ''' Concatenates the reservation SQL built for each line from the given warehouse, principal and
    ''' status, and runs it as one transaction, so all lines' reservations change together or not at
    ''' all.
    ''' </summary>
    Public Shared Function UpdateReservations(lPrincipalID As Long, lWarehouseID As Long, typPurchaseCreditLines As cls_PurchaseCreditLine(), ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            'Update reservation if we are NOT despatching
            Dim sSQL As String = ""
            For iCount = 0 To typPurchaseCreditLines.Length - 1
                sSQL += clsPurchaseCreditBatchDetail.GetSQL_UpdateReservations(typPurchaseCreditLines(iCount), lWarehouseID, lPrincipalID, lStatusID, typConnection)
            Next

            ' When no line produced any SQL, for example with an empty array, no transaction is
            ' run.
            If sSQL.Length > 0 Then
                Return typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' True here means nothing needed doing, not that anything was executed.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Any exception, including one from a line array that is Nothing, is reported and
            ' turned into False.
            Return False
        End Try
    End Function
#End Region

End Class
