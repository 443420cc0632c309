' Manages sales order bulk pick slips: it reads, inserts, updates and deletes SalesOrderBulkSlip
' rows through SQL text built here, and drives the auto-pick run that fills a new slip with
' orders. PrintBulkPickSlip is the main path: it inserts the slip header and delivery runs in one
' transaction, auto-picks each eligible order through AutoPickOrder (which may call OverpickLine
' to adjust batch rows in memory), then either prints the slip or undoes the picks, restores
' stamped orders and deletes the slip. CheckBulkSlipOrders and FindInsufficientStock are checks a
' caller can run on the order list beforehand, and GetDetails serves code and ID lookups for
' AdvancedTextBox. Every method catches exceptions and passes them to the handler's Err_Handler.
#Region " Imports "

Imports CommonLibrary
Imports CommonLibrary.LocalisationTools
Imports ICS.Connector
Imports ICS.Connector.CentralHandler
Imports ICS.Connector.ConnectionVariables
Imports ICS.Core.Framework.Security
Imports ICS.Desktop.Components.StandardGrid

Imports System.Text
Imports System.Drawing.Printing

#End Region

''' <summary>
''' Instance state is only the event and the abort flag; all the other methods are Shared, so an
''' instance is needed only for PrintBulkPickSlip, AutoPickOrder, OverpickLine and the GetDetails
''' lookup.
''' </summary>
Public Class clsSalesOrderBulkSlip
    Implements AdvancedTextBox.iGetDetails


#Region " Properties & Variables "

    ''' <summary>
    ''' Raised once for each order that AutoPickOrder picks without skipping during a new,
    ''' non-reprint run; orders stamped through bIncludeAllOrders, skipped orders and reprints raise
    ''' nothing, so a listener counting events sees only picked orders.
    ''' </summary>
    Public Event ProcessedSalesOrder(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Reset to False at the start of every PrintBulkPickSlip call.
    ''' </summary>
    Private _bAbort As Boolean
#End Region

#Region "Create"

    ''' <summary>
    ''' Maps one row of a SalesOrderBulkSlip result set into a cls_SalesOrderBulkSlip, with lRow
    ''' choosing the row and defaulting to the first. An empty or failed dataset returns a new blank
    ''' object, so the caller cannot tell "not found" from an error by the result alone. Only the
    ''' two date columns are checked for DBNull; a null in any other column fails its cast, the
    ''' catch reports it, and the partly filled object is returned.
    ''' </summary>
    Public Shared Function Populate_SalesOrderBulkSlip(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderBulkSlip
        Dim typReturn As New cls_SalesOrderBulkSlip
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    Return typReturn
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return typReturn
            End Select

            ' Columns are read by name, so the dataset must come from GetSQL_SalesOrderBulkSlip or
            ' from a query with the same column names.
            With dtsDataset.Tables(0).Rows(lRow)
                typReturn.ID = CType(.Item("ID"), Long)
                typReturn.SlipNumber = .Item("SlipNumber").ToString
                If Not IsDBNull(.Item("DateCreated")) Then typReturn.DateCreated = CDate(.Item("DateCreated"))
                typReturn.CreatedByID = CType(.Item("CreatedByID"), Long)
                typReturn.CustomerID = CType(.Item("CustomerID"), Long)
                If Not IsDBNull(.Item("DateWanted")) Then typReturn.DateWanted = CDate(.Item("DateWanted"))
                typReturn.WarehouseID = CType(.Item("WarehouseID"), Long)
                typReturn.ManifestID = CType(.Item("ManifestID"), Long)
                typReturn.PrintNumber = CType(.Item("PrintNumber"), Integer)
                ' The stored flag is cast straight to the YesNoType enum, so the column holds the
                ' enum's numeric value, which is how GetSQL_Insert_SalesOrderBulkSlip writes it.
                typReturn.PrintNeededFlag = CType(.Item("PrintNeededFlag"), DBConnector.YesNoType)
                typReturn.ManifestCounter = CType(.Item("ManifestCounter"), Integer)

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Inserts the slip header and its delivery runs as one transaction and, on success, leaves the
    ''' new identity in the object's ID. Each step runs only while bOK is still True, so the first
    ''' failure stops the chain and returns False after a rollback.
    ''' </summary>
    Public Shared Function InsertSalesOrderBulkSlip(ByVal typSalesOrderBulkSlip As cls_SalesOrderBulkSlip, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            Dim sSQL As String = ""

            bOK = typConnection.dbcConnector.BeginTransaction

            If bOK Then
                ' The slip number is produced inside the same SQL batch: the expression text from
                ' GenerateNumber is assigned to @SlipNumber, and the INSERT text refers to that
                ' variable, so the insert cannot run without this DECLARE and SET in front of it.
                ' The generated number is not copied back into the object's SlipNumber.
                sSQL = "DECLARE @SlipNumber AS NVarchar(20) "
                sSQL &= " SET @SlipNumber = (" & clsCommonFunctions.GenerateNumber("SALES_ORDER_BULK_SLIP", typConnection) & ")"
                sSQL &= GetSQL_Insert_SalesOrderBulkSlip(typSalesOrderBulkSlip, typConnection)

                bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If bOK Then
                ' ID must be assigned before InsertDeliveryRuns, which receives the same object
                ' and is called before the commit.
                typSalesOrderBulkSlip.ID = typConnection.dbcConnector.Identity
            End If

            If bOK Then
                bOK = clsSalesOrderBulkSlipDelivRun.InsertDeliveryRuns(typSalesOrderBulkSlip, typConnection)
            End If

            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            ' This single check covers a failure at any step, including BeginTransaction itself,
            ' and reports the connector's last error rather than an exception.
            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes only the header row by ID, outside any transaction, and returns the connector's
    ''' ExecSQL result; if an exception is caught the function falls through to its default of
    ''' False.
    ''' </summary>
    Public Shared Function DeleteSalesOrderBulkSlip(ByVal lSalesOrderBulkSlipID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_SalesOrderBulkSlip(lSalesOrderBulkSlipID, typConnection)

            Return (typConnection.dbcConnector.ExecSQL(sSQL))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Basic SQL"

    Public Shared Function GetSQL_Insert_SalesOrderBulkSlip(ByVal typSalesOrderBulkSlip As cls_SalesOrderBulkSlip, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typSalesOrderBulkSlip

                sReturn = " INSERT INTO [SalesOrderBulkSlip] "
                sReturn &= " ( "
                sReturn &= "  [SlipNumber] "
                sReturn &= ", [DateCreated] "
                sReturn &= ", [CreatedByID] "
                sReturn &= ", [CustomerID] "
                sReturn &= ", [DateWanted] "
                sReturn &= ", [WarehouseID] "
                sReturn &= ", [ManifestID] "
                sReturn &= ", [PrintNumber] "
                sReturn &= ", [PrintNeededFlag] "
                sReturn &= ", [ManifestCounter] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  @SlipNumber "
                sReturn &= ", GetDate() "
                sReturn &= ", " & typConnection.chlHandler.UserID
                sReturn &= ", " & .CustomerID
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                sReturn &= ", " & .WarehouseID
                sReturn &= ", " & .ManifestID
                sReturn &= ", " & .PrintNumber
                ' PrintNeededFlag concatenates as its numeric enum value, not as a word.
                sReturn &= ", " & .PrintNeededFlag
                sReturn &= ", " & .ManifestCounter
                sReturn &= " ) "

            End With

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every editable column for the row whose ID matches the
    ''' object. DateCreated and CreatedByID are left out, so they keep the values set at insert.
    ''' SlipNumber goes through Str2SQL because it is the only text column here; the rest are
    ''' numbers or the wanted date. An exception gives the same LogCriticalError fallback as the
    ''' insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderBulkSlip(ByVal typSalesOrderBulkSlip As cls_SalesOrderBulkSlip, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typSalesOrderBulkSlip

                sReturn = " UPDATE [SalesOrderBulkSlip] "
                sReturn &= " SET "
                sReturn &= "  [SlipNumber] = " & typConnection.dbcConnector.Str2SQL(.SlipNumber)
                sReturn &= ", [CustomerID] = " & .CustomerID
                sReturn &= ", [DateWanted] = " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                sReturn &= ", [WarehouseID] = " & .WarehouseID
                sReturn &= ", [ManifestID] = " & .ManifestID
                sReturn &= ", [PrintNumber] = " & .PrintNumber
                sReturn &= ", [PrintNeededFlag] = " & .PrintNeededFlag
                sReturn &= ", [ManifestCounter] = " & .ManifestCounter
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID
            End With

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds the DELETE for one slip ID, with the same LogCriticalError fallback on an exception.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderBulkSlip(ByVal lSalesOrderBulkSlipID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try

            sReturn = " DELETE [SalesOrderBulkSlip] "
            sReturn &= " WHERE "
            sReturn &= " [ID] = " & lSalesOrderBulkSlipID
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

#End Region

#Region "Retrieve"

    ''' <summary>
    ''' Builds the SELECT used by both GetSalesOrderBulkSlip overloads and GetBulkSlipList.
    ''' sCondition is appended as given, so it must carry its own leading WHERE and any ORDER BY; an
    ''' empty condition returns every slip. DeliveryRunID is selected but
    ''' Populate_SalesOrderBulkSlip does not read it.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderBulkSlip(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturn As String = ""
        Try
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [SlipNumber] "
            sReturn &= ", [DateCreated] "
            sReturn &= ", [CreatedByID] "
            sReturn &= ", [DeliveryRunID] "
            sReturn &= ", [CustomerID] "
            sReturn &= ", [DateWanted] "
            sReturn &= ", [WarehouseID] "
            sReturn &= ", [ManifestID] "
            sReturn &= ", [PrintNumber] "
            sReturn &= ", [ManifestCounter] "
            sReturn &= ", [PrintNeededFlag] "
            sReturn &= " FROM [SalesOrderBulkSlip] "
            sReturn &= sCondition

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the search-clause overload, so the same
    ''' header-only rules apply.
    ''' </summary>
    Public Shared Function GetSalesOrderBulkSlip(ByVal lSalesOrderBulkSlipID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrderBulkSlip
        Dim typReturn As New cls_SalesOrderBulkSlip
        Try

            typReturn = GetSalesOrderBulkSlip(" WHERE [ID] = " & lSalesOrderBulkSlipID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Returns only the first row the search finds; with several matches the choice depends on the
    ''' database's row order, since no ORDER BY is added. With bHeaderOnly False a second query
    ''' fills _DeliveryRunCodes from the ConcatSalesBulkDelivRuns function, passing the slip ID and
    ''' 1. When nothing matches, the blank object's ID is still passed to that function.
    ''' </summary>
    Public Shared Function GetSalesOrderBulkSlip(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrderBulkSlip

        Dim typReturn As New cls_SalesOrderBulkSlip
        Try
            Dim sSQL As String = ""
            Dim dtsDatasetLines As DataSet

            sSQL = GetSQL_SalesOrderBulkSlip(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typReturn = Populate_SalesOrderBulkSlip(dtsDataset, typConnection, 0)

            'Get the delivery run codes
            If Not bHeaderOnly Then
                sSQL = "SELECT dbo.ConcatSalesBulkDelivRuns(" & typReturn.ID & ", 1) AS DelivRunCodes"
                dtsDatasetLines = typConnection.dbcConnector.GetDataSet(sSQL)
                ' An empty result leaves _DeliveryRunCodes as it was; an error is reported and the
                ' header already read is returned, so the caller still gets the slip without
                ' codes.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDatasetLines)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return typReturn
                    Case Else
                        typReturn._DeliveryRunCodes = dtsDatasetLines.Tables(0).Rows(0).Item("DelivRunCodes").ToString
                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Works like the single-slip read but returns one object per row in result order; an empty
    ''' match or a failed query gives an empty list. Without bHeaderOnly it runs one extra
    ''' ConcatSalesBulkDelivRuns query per slip, so 50 slips take 51 round trips.
    ''' </summary>
    Public Shared Function GetBulkSlipList(ByVal sSearchClause As String, ByVal bHeaderOnly As Boolean, ByVal typConnection As clsConnectionVars) As List(Of cls_SalesOrderBulkSlip)

        Dim lstReturn As New List(Of cls_SalesOrderBulkSlip)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_SalesOrderBulkSlip(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typNewRow As cls_SalesOrderBulkSlip
            Dim dtsDatasetLines As DataSet

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    Return lstReturn
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return lstReturn
            End Select

            For intRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                typNewRow = Populate_SalesOrderBulkSlip(dtsDataset, typConnection, intRow)

                'Get the delivery run codes
                If Not bHeaderOnly Then
                    sSQL = "SELECT dbo.ConcatSalesBulkDelivRuns(" & typNewRow.ID & ", 1) AS DelivRunCodes"
                    dtsDatasetLines = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDatasetLines)
                        Case DBConnector.TrueFalseErrorType.True
                        ' Unlike the single-slip read, an error here is reported and the loop goes
                        ' on: the slip is still added, just without its delivery run codes.
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Case Else
                            typNewRow._DeliveryRunCodes = dtsDatasetLines.Tables(0).Rows(0).Item("DelivRunCodes").ToString
                    End Select
                End If

                lstReturn.Add(typNewRow)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstReturn
    End Function

    ''' <summary>
    ''' Checks each order's sales-order record lock before a bulk slip run. Returns True when
    ''' nothing is locked or when the user agrees to drop the locked orders, which are then removed
    ''' from lstOrders itself, so the caller's list shrinks. Returns False if the user answers No or
    ''' an exception is caught, since the function's default is False.
    ''' </summary>
    Public Shared Function CheckBulkSlipOrders(ByVal lstOrders As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lngRecordLock As Long
            Dim strUserName As String = ""
            Dim typSalesOrder As New clsSalesOrder(typConnection)
            Dim strCode As String = ""
            Dim strMsg As New StringBuilder
            Dim lstLockedOrders As New List(Of Long)

            ' The lock type's parameter ID is found once by matching the SalesOrder lock type's
            ' numeric value in NumField1, and reused for every order.
            lngRecordLock = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(eRecordLockType.SalesOrder))

            For Each lOrderID As Long In lstOrders
                ' Any result other than False, including an error from CheckLock, is treated as
                ' locked, so an order whose lock state cannot be read is also listed and offered
                ' for removal.
                If clsRecordLock.CheckLock(lngRecordLock, lOrderID, False, typConnection, strUserName) <> DBConnector.TrueFalseErrorType.False Then
                    'Locked!
                    typSalesOrder.GetDetails(lOrderID, strCode, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                    strMsg.AppendLine(typConnection.chlHandler.GetMLMessage("stdLockedBy", {strCode, strUserName}))
                    lstLockedOrders.Add(lOrderID)
                End If
            Next

            'If any orders are locked, ask the user if they want to remove them
            If strMsg.Length > 0 Then
                ' The function's own name holds its result, so a Yes both sets the return value to
                ' True and triggers the removal below.
                CheckBulkSlipOrders = (typConnection.chlHandler.MLMsg_Handler("clsSalesOrderBulkSlip_1", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, {strMsg.ToString}) = MsgBoxResult.Yes)
                If CheckBulkSlipOrders Then
                    For Each lOrderID As Long In lstLockedOrders
                        lstOrders.Remove(lOrderID)
                    Next
                End If
            Else
                CheckBulkSlipOrders = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Auto Pick"

    ''' <summary>
    ''' Runs a bulk pick slip. For a new slip it inserts the header, auto-picks the eligible orders,
    ''' prunes lstSalesOrders in place to the orders kept, and prints; for a reprint it skips all of
    ''' that and prints lstSalesOrders as given against the existing typBulkSlip.ID. Picking is not
    ''' one transaction: AutoPickOrder saves each order as it goes, and a failure is undone
    ''' afterwards by reversing orders, restoring stamps and deleting the slip. Returns False if the
    ''' insert fails, a pick fails or an exception is caught.
    ''' </summary>
    Public Function PrintBulkPickSlip(ByVal lstSalesOrders As List(Of Long), ByVal bIsReprint As Boolean, ByVal typBulkSlip As cls_SalesOrderBulkSlip, ByVal bUsePromoPricing As Boolean, ByVal lPromoProductID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing, Optional bIncludeAllOrders As Boolean = False) As Boolean
        Try
            'Variant to keep track of orders that are picked for the bulk slip
            Dim lstPickedOrders As New List(Of Long)
            'Variant to keep track of orders that are skipped
            Dim lstSkippedOrders As New List(Of Long)
            'Orders stamped with this slip's ID, with the slip ID they held before
            Dim dicStampedOrders As New Dictionary(Of Long, Long)

            Dim bSkip As Boolean
            Dim bOK As Boolean

            Dim typSalesOrder As cls_SalesOrder

            _bAbort = False
            If Not bIsReprint Then
                'New
                'Insert bulk slip record
                If Not InsertSalesOrderBulkSlip(typBulkSlip, typConnection) Then Return False

                'Loop round orders for bulk pick slip
                For Each lSalesOrderID As Long In lstSalesOrders

                    'Get sales order values
                    typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection)

                    'Only attempt to autopick orders that are 'Unpicked' or 'Partial'
                    Select Case clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", typSalesOrder.OperationalStatusID)
                        ' Confirmed and PartPicked have empty branches, so those statuses leave
                        ' the Select and go on to be auto-picked; only the Case Else path reaches
                        ' Continue For.
                        Case eSalesOrdPhysicalStatus.Confirmed
                        Case eSalesOrdPhysicalStatus.PartPicked
                        Case Else
                            ' With bIncludeAllOrders an order in any other status is not picked
                            ' but tied to this slip directly, and its earlier BulkPickSlipID is
                            ' remembered so a rollback can put it back. The entry is recorded only
                            ' after the UPDATE succeeds, so a failed stamp leaves nothing to
                            ' restore. Stamped orders stay in lstSalesOrders and are printed with
                            ' the picked ones.
                            If bIncludeAllOrders Then
                                bOK = typConnection.dbcConnector.ExecSQL("UPDATE SalesOrder SET BulkPickSlipID = " & typBulkSlip.ID & " WHERE ID = " & CStr(lSalesOrderID))
                                If Not bOK Then Exit For
                                dicStampedOrders(lSalesOrderID) = typSalesOrder.BulkPickSlipID
                            Else
                                lstSkippedOrders.Add(lSalesOrderID)
                            End If
                            Continue For
                    End Select

                    ' bSkip goes ByRef into AutoPickOrder, which only ever sets it to True, so it
                    ' must be cleared before each call or one skipped order would mark every later
                    ' one as skipped too.
                    bSkip = False
                    typSalesOrder._PromotionProductID = lPromoProductID
                    'auto pick order
                    bOK = AutoPickOrder(typSalesOrder, typBulkSlip.ID, typBulkSlip._AllowPartialPicks, bUsePromoPricing, bSkip, typBulkSlip._OverPickStock, typConnection)

                    ' A failed pick stops the whole run with bOK False, and the rollback below
                    ' undoes the orders picked so far.
                    If Not bOK Then Exit For

                    If bSkip Then
                        'Skip this order
                        lstSkippedOrders.Add(lSalesOrderID)
                    Else
                        lstPickedOrders.Add(lSalesOrderID)
                        'Raise the processed sales order event
                        RaiseEvent ProcessedSalesOrder(Me, New EventArgs())
                    End If


                Next

                'Remove any skipped orders from the original list
                For Each lOrderID As Long In lstSkippedOrders
                    ' After this pruning, bOK holds the result of the last step that ran. Example:
                    ' if every order was left out by the status filter without bIncludeAllOrders,
                    ' bOK was never set and is False; if every order reached AutoPickOrder and was
                    ' skipped there, bOK is True. Either way the list is empty, so the slip is
                    ' undone, but the value returned differs.
                    lstSalesOrders.Remove(lOrderID)
                Next

                'Were any SO's picked successfully
                If Not bOK Or lstSalesOrders.Count = 0 Then

                    'Reverse all the orders back who have states changed
                    Dim lUnpickedStatusID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.NonInvoiced)

                    ' The status ID passed to ReverseSalesOrder is the NonInvoiced financial
                    ' status. Only orders that AutoPickOrder actually saved are reversed; skipped
                    ' orders were never written, and stamped ones are handled next.
                    For Each iOrderID As Long In lstPickedOrders
                        clsSalesOrder.ReverseSalesOrder(iOrderID, lUnpickedStatusID, False, 0, True, typConnection)
                    Next

                    For Each kvpStamped As KeyValuePair(Of Long, Long) In dicStampedOrders
                        ' Restores each stamped order's previous BulkPickSlipID with a
                        ' parameterised UPDATE; the results are not checked.
                        typConnection.dbcConnector.ExecSQL("UPDATE SalesOrder SET BulkPickSlipID = @BulkPickSlipID WHERE ID = @ID", New Hashtable From {{"@BulkPickSlipID", kvpStamped.Value}, {"@ID", kvpStamped.Key}})
                    Next

                    ' The slip header is removed once the orders have been dealt with; the delete
                    ' result is not checked either.
                    DeleteSalesOrderBulkSlip(typBulkSlip.ID, typConnection)

                    Return bOK

                End If

            End If

            ' Reached for a reprint or for a new run with at least one kept order; the print uses
            ' the pruned list and the slip ID set by the insert.
            clsBulkSalesPickSipPrint.PrintBulkPickSlip(lstSalesOrders, typBulkSlip.ID, bIsReprint, typConnection, pstPrinterSettings)

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Auto-picks one sales order in memory and then saves it. Every line starts as fully shipped;
    ''' stock lines are allocated to bins by AutoPopulateBins, and a shortfall is overpicked,
    ''' partially picked or turns the order into a skip, depending on the flags. A skip sets bSkip
    ''' and returns True before anything is saved. Otherwise the order is marked Picked, tied to
    ''' lBulkSlipID and marked printed, and UpdateSalesOrder's result is returned; an empty or
    ''' failed line query returns False.
    ''' </summary>
    Public Function AutoPickOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal lBulkSlipID As Long, ByVal bAllowPartialPick As Boolean, ByVal bUsePromoPricing As Boolean, ByRef bSkip As Boolean, ByVal bOverPickStock As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim dtsLineData As New DataSet
            Dim dtsBatchData As DataSet
            Dim decAutoPopulate As Decimal
            Dim typSalesOrderLine As cls_SalesOrderLine
            Dim bNonSOHLine As Boolean
            Dim typNewBatchDetail As cls_SalesOrderBatchDetail
            Dim bOrderLinePicked As Boolean
            Dim decQtyInSOHUOM As Decimal
            Dim lBinID As Long = -1

            dtsLineData = clsSalesOrderLine.GetSalesOrderLinesDataset(typSalesOrder.ID, typConnection)
            ' The batch rows for the whole order are loaded once; this same table is passed to
            ' AutoPopulateBins and OverpickLine and then read back through dvBatchDetail, so a row
            ' OverpickLine adds for a line appears in that line's batch details.
            dtsBatchData = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(typSalesOrder, typConnection)
            Dim dvBatchDetail As New DataView(dtsBatchData.Tables(0))
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLineData)
                Case DBConnector.TrueFalseErrorType.True, DBConnector.TrueFalseErrorType.Error
                    'SKip
                    Return False
            End Select

            ' The line array is sized to the row count so each line object sits at the same index
            ' as its dataset row.
            ReDim typSalesOrder.SalesOrderLines(dtsLineData.Tables(0).Rows.Count - 1)

            For lLineCount = 0 To dtsLineData.Tables(0).Rows.Count - 1
                With dtsLineData.Tables(0).Rows(lLineCount)
                    ' Shipped quantities are set to the ordered ones in the dataset row before
                    ' Populate_SalesOrderLine reads it, so each line object starts as a full pick
                    ' and only shortfalls are taken off later.
                    .Item("QtyShipped") = .Item("QtyOrdered")
                    .Item("SOHQtyShipped") = .Item("SOHQtyOrdered")
                    bNonSOHLine = False
                    ' A line counts as non-stock if either flag is Yes; such lines get no bin
                    ' allocation and no batch details.
                    If (.Item("NonInventory") = DBConnector.YesNoType.Yes) Or (.Item("NonInventoryItem") = DBConnector.YesNoType.Yes) Then bNonSOHLine = True
                End With
                typSalesOrderLine = clsSalesOrderLine.Populate_SalesOrderLine(dtsLineData, lLineCount, typConnection)
                typSalesOrder.SalesOrderLines(lLineCount) = typSalesOrderLine

                If Not bNonSOHLine Then
                    ' The return value is treated as the quantity still unallocated, in
                    ' stock-on-hand units: zero or less means the line was fully picked. It is
                    ' passed to OverpickLine as the remaining SOH quantity, or subtracted from
                    ' SOHQtyShipped for a partial pick.
                    decAutoPopulate = clsProductWarehouseBatchBin.AutoPopulateBins(dtsLineData, dtsBatchData, lLineCount, dtsLineData.Tables(0)(lLineCount).Item("QtyShipped"), typSalesOrder.WarehouseID, Today, "SalesOrderLineID", "QtyShipped", lBinID, typConnection, False, False)

                    If decAutoPopulate > 0 Then
                        'Check if we're overpicking
                        If bOverPickStock Then
                            'Amend the SOH Quantities so the expected stock is SOH - Qty to pick
                            OverpickLine(typSalesOrderLine, decAutoPopulate, dtsBatchData, typConnection)
                        Else
                            ' Without partial picks one short line skips the whole order; lines
                            ' already handled exist only in memory, so returning here leaves
                            ' nothing saved.
                            If Not bAllowPartialPick Then
                                bSkip = True
                                Return True
                            Else
                                'Set the fact the first line got partially picked
                                bOrderLinePicked = True

                                'Update the SO header Total with any backorder quantities that exist
                                'Get qty in SOH
                                decQtyInSOHUOM = clsUnitOfMeasure.GetFromStockOnHandUOMQty(typSalesOrderLine.ProductUOMID, decAutoPopulate, typConnection)

                                ' Example: a line ordering 10 SOH units with 3 unallocated ends
                                ' with SOHQtyShipped 7, QtyShipped lowered by those 3 units
                                ' converted through the line's ProductUOMID, and, when the order
                                ' allows partial backorders, BackOrderQty set to that converted
                                ' amount.
                                typSalesOrderLine.SOHQtyShipped -= decAutoPopulate
                                typSalesOrderLine.QtyShipped -= decQtyInSOHUOM

                                If typSalesOrder.AllowPartialBackorders <> 0 Then
                                    typSalesOrderLine.BackOrderQty = decQtyInSOHUOM
                                End If

                                ' The line is recalculated because its shipped quantity has
                                ' changed.
                                clsSalesOrder.CalculateOrderLine(typSalesOrderLine, True, typConnection)

                            End If
                        End If
                    Else
                        'Here when the line can be fully picked

                    End If

                    'Add a batch detail entry for this data
                    dvBatchDetail.Table.AcceptChanges()
                    ' AcceptChanges marks every pending row of the batch table unchanged and drops
                    ' rows flagged deleted; the view is then filtered to this line's ID so only
                    ' its batch rows are copied into BatchDetailLines.
                    dvBatchDetail.RowFilter = "SalesOrderLineID = " & dtsLineData.Tables(0).Rows(lLineCount).Item("ID")

                    For intLineBatch = 0 To dvBatchDetail.Count - 1
                        With typSalesOrderLine
                            typNewBatchDetail = clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dvBatchDetail, typConnection, intLineBatch)
                            .BatchDetailLines.Add(typNewBatchDetail)

                            'If this detail is to add a pallet then the pallets table needs to be populated
                            If typNewBatchDetail.PackageID > 0 Then
                                ' A package line is added to the order once per distinct
                                ' PackageID; later batch rows with the same package, on this line
                                ' or any other, find it through Exists and add nothing.
                                With typSalesOrder
                                    'We must add a pallet line
                                    If Not .PackageLines.Exists(Function(typPackLine As cls_SalesOrderPackage) typPackLine.PackageID = typNewBatchDetail.PackageID) Then
                                        'Add the pallet line
                                        .PackageLines.Add(New cls_SalesOrderPackage)
                                        .PackageLines(.PackageLines.Count - 1).PackageID = typNewBatchDetail.PackageID
                                    End If
                                End With
                            End If
                        End With
                    Next
                End If
            Next

            'Populate the sales order extra charges table
            clsSalesOrderExtraCharge.PopulateSalesOrderExtraCharges(clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(typSalesOrder, typConnection), typSalesOrder, typConnection)

            With typSalesOrder
                ' These header values are set whether or not any line was shortened, on the object
                ' that UpdateSalesOrder receives below.
                .OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Picked)
                .BulkPickSlipID = lBulkSlipID
                .OrderPrinted = DBConnector.YesNoType.Yes
            End With

            ' Totals are recalculated only when some line was partially picked; overpicked lines
            ' keep their full quantities and do not trigger it. With promo pricing the promotion
            ' calculation is used instead, using the promotion product ID the caller set on the
            ' order.
            If bOrderLinePicked Then
                If bUsePromoPricing Then
                    clsSalesOrder.CalculatePromotionPrices(typSalesOrder, typConnection)
                Else
                    clsSalesOrder.CalculateTotals(typSalesOrder, typConnection)
                End If
            End If

            ' Returns False for a failed save; a caught exception also yields False as the
            ' function's default.
            Return clsSalesOrder.UpdateSalesOrder(typSalesOrder, False, False, False, True, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Used when stock is short but overpicking is allowed: it grows the batch rows by the
    ''' shortfall so the pick goes through at full quantity. If the line already has a batch row,
    ''' the first one is enlarged by the unallocated SOH quantity; if not, a row is added on the
    ''' product's default bin, creating the batch-bin record when none exists. Changes are made to
    ''' dtsBatches in memory, and the caller reads them back through its own view of the same table.
    ''' </summary>
    Private Sub OverpickLine(ByVal typLine As cls_SalesOrderLine, ByVal decSOHQtyRemain As Decimal, ByVal dtsBatches As DataSet, ByVal typConnection As clsConnectionVars)
        Try
            Dim decTotal As Decimal
            Dim lBinID As Long = -1
            'get a dataview from the batch picks table
            Dim dvBatchData As New DataView(dtsBatches.Tables(0))
            Dim typWH As cls_WMS_ProdWH
            Dim lBatchBinID As Long
            Dim drNewBatchRow As DataRow

            dvBatchData.RowFilter = "SalesOrderLineID = " & typLine.ID
            If dvBatchData.Count > 0 Then
                'A line exists, update the QtyShipped and SOHQtyShipped entries
                decTotal = dvBatchData(0).Item("QtyShipped") * typLine._UOMConvQty
                decTotal += decSOHQtyRemain
                ' When the total equals the line's full SOH quantity the line's own QtyShipped is
                ' copied, which avoids rounding drift from dividing; otherwise the total is
                ' divided back and rounded to three places, so 13 with a conversion of 3 gives
                ' 4.333.
                If decTotal = typLine.SOHQtyShipped Then
                    dvBatchData(0).Item("QtyShipped") = typLine.QtyShipped
                Else
                    dvBatchData(0).Item("QtyShipped") = gcmlFunction.RoundNumber(decTotal / typLine._UOMConvQty, 3)
                End If
                ' Only the first matching row is changed, even if the line has several batch rows.
                dvBatchData(0).Item("SOHQtyShipped") = decTotal
            Else
                'No line exists, create a new batch detail line
                'Get the default bin
                typWH = clsProductWarehouse.GetWMS_ProdWH(typLine.WarehouseID, lBinID, typLine.ProductID, typConnection)
                'Get the prodwhbatchbin record
                lBatchBinID = clsProductWarehouseBatchBin.GetProdWHBatchBin(typLine.ProductID, typLine.WarehouseID, typWH.BinLocationID, typConnection).ID
                ' A returned ID of 0 is taken as no batch-bin record for that product, warehouse
                ' and bin, so a default entry is created and its ID used instead.
                If lBatchBinID = 0 Then
                    'Create one!
                    lBatchBinID = clsProductWarehouseBatchBin.CreateDefaultEntry(typLine.ProductID, typLine.WarehouseID, typWH.BinLocationID, lBinID, typConnection)
                End If

                'Add a new row
                drNewBatchRow = dtsBatches.Tables(0).NewRow

                With drNewBatchRow
                    .Item("ProductID") = typLine.ProductID
                    .Item("BinLocationID") = typWH.BinLocationID
                    .Item("ProdWHBatchBinID") = lBatchBinID
                    .Item("SalesOrderID") = typLine.SalesOrderID
                    .Item("SalesOrderLineID") = typLine.ID
                    ' The new row carries the line's whole QtyShipped, since no batch row existed
                    ' for this line.
                    .Item("QtyShipped") = typLine.QtyShipped
                End With

                dtsBatches.Tables(0).Rows.Add(drNewBatchRow)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region "iGetDetails Functions"

    ''' <summary>
    ''' Lookup used by AdvancedTextBox: finds one slip by ID or by slip number and, on a unique
    ''' match, writes back the ID, the slip number as the code and an empty description. Returns
    ''' False for no match, an error, or more than one match.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Dim strSQL As String = ""

            ' Code searches are wrapped in a TOP 2 subquery: two rows are enough to tell a unique
            ' match from an ambiguous one without reading every match.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                strSQL &= " SELECT TOP 2 * FROM ("
            End If

            strSQL &= " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [SlipNumber] "
            strSQL &= " FROM "
            strSQL &= "   [SalesOrderBulkSlip] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL &= " WHERE [SalesOrderBulkSlip].[ID] = " & lID
            Else
                strSQL &= " ) As [SalesOrderBulkSlip] "
                strSQL &= " WHERE "

                Select Case eSearch

                    Case AdvancedTextBox.eSearchField.Code
                        ' Only the Code field adds a condition; sSearch1 and sSearch2 are not
                        ' used.
                        strSQL &= " [SlipNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                End Select
            End If

            Dim dtsTemp As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' With TOP 2, a count above one means the slip number matched more than one
                    ' slip, and the lookup refuses to choose.
                    If dtsTemp.Tables(0).Rows.Count > 1 Then Return False
                    'Only the one row has been returned
                    sCode = dtsTemp.Tables(0).Rows(0).Item("SlipNumber").ToString
                    sDescription = ""

                    lID = CLng(dtsTemp.Tables(0).Rows(0).Item("ID"))

                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
#End Region

    ''' <summary>
    ''' Runs the stored grdSalesPickPrompt grid query for the given orders and returns its rows as a
    ''' DataView. Returns Nothing if that grid has no SQL stored or an exception is caught; if the
    ''' query itself fails the error is reported and whatever view the connector returned is passed
    ''' back.
    ''' </summary>
    Public Shared Function FindInsufficientStock(ByVal lstOrders As List(Of Long), ByVal typConnection As clsConnectionVars) As DataView
        Dim dvInsufficientOrders As DataView = Nothing
        Try

            Dim strSql As New StringBuilder
            Dim strOrders As New StringBuilder
            ' Builds the ID list for the query text: orders 101 and 102 give "101, 102", and an
            ' empty list gives an empty string.
            For Each lngOrderID As Long In lstOrders
                If strOrders.Length > 0 Then strOrders.Append(", ")
                strOrders.Append(lngOrderID)
            Next

            Dim typGridInfo As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = 'grdSalesPickPrompt'", typConnection)

            ' Without a stored statement there is nothing to run, so Nothing is returned without
            ' an error report.
            If typGridInfo.SQL_Statement = "" Then Return Nothing

            strSql.Append(typGridInfo.SQL_Statement)

            'Replace any '%LangID%' parameters with the current language id
            strSql.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            ' The placeholder is replaced with the bare ID list, so the stored SQL must put it
            ' where a comma-separated list of numbers is valid, such as inside IN ( ).
            strSql.Replace("%SalesOrderIDs%", strOrders.ToString)

            dvInsufficientOrders = typConnection.dbcConnector.GetDataView(strSql.ToString)
            If dvInsufficientOrders Is Nothing OrElse dvInsufficientOrders.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dvInsufficientOrders

    End Function

    ''' <summary>
    ''' Marks a slip as printed: one UPDATE adds 1 to PrintNumber and sets PrintNeededFlag to 0, and
    ''' because the increment happens in the statement itself no prior read of PrintNumber is
    ''' needed. The connector's ExecSQL result is returned, or False after a caught exception.
    ''' </summary>
    Public Shared Function IncrementPrintVersion(ByVal lBulkPickSlipID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "UPDATE SalesOrderBulkSlip SET PrintNumber = PrintNumber + 1, PrintNeededFlag = 0 WHERE ID =  " & lBulkPickSlipID
            Return typConnection.dbcConnector.ExecSQL(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
