' Reads purchase credit headers from the PurchaseCredit table into cls_PurchaseCredit objects and
' sets their printed flags. GetPurchaseCredit reads one row, maps it through
' Populate_PurchaseCredit and ColumnValue, then attaches the debtor or creditor charged.
' GetPurchaseCreditDetails starts from that result and adds lines, extra charges, packages and the
' receiver address. Failures go to the connection's error handler and are not rethrown. Readers
' return whatever object they had built, and UpdatePrintedFlag returns False.
Imports System.Reflection
Imports DBConnector

''' <summary>
''' Reads and flags purchase credits (table PurchaseCredit, one column for each field of
''' cls_PurchaseCredit).
''' </summary>
Public Class clsPurchaseCredit

    ''' <summary>
    ''' The credit's header with the party charged: the customer (ChargedID is the debtor) when
    ''' Charged is Customer, else the supplier; or an empty credit (ID 0) when there is no such
    ''' row. A failed read is reported.
    ''' </summary>
    Public Shared Function GetPurchaseCredit(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As cls_PurchaseCredit
        Dim typPurchaseCredit As New cls_PurchaseCredit
        Try
            ' The ID is a Long, so the concatenated text holds only its digits.
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [PurchaseCredit] WHERE [ID] = " & lPurchaseCreditID)
            ' DatasetIsEmpty gives three results. In the True case (no rows) nothing is done, and
            ' the new, unfilled object is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.False
                    ' Only the first row of the result is read.
                    typPurchaseCredit = Populate_PurchaseCredit(dsData.Tables(0).Rows(0))
                    With typPurchaseCredit
                        If .Charged = ePurchaseCreditCharged.Customer Then
                            .Customer = clsDebtor.GetDebtor(.ChargedID, typConnection, True, False)
                        Else
                            ' A set SupplierID takes priority over ChargedID. For example,
                            ' SupplierID 0 with ChargedID 15 loads creditor 15, while SupplierID 7
                            ' loads creditor 7 whatever ChargedID holds.
                            .Supplier = clsCreditor.GetCreditor(If(.SupplierID > 0, .SupplierID, .ChargedID), typConnection, True)
                        End If
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseCredit
    End Function

    ''' <summary>
    ''' The header and its party charged (GetPurchaseCredit) with everything a print needs: the
    ''' lines, the extra charges, the packages and the receiver's address.
    ''' </summary>
    Public Shared Function GetPurchaseCreditDetails(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As cls_PurchaseCredit
        Dim typPurchaseCredit As cls_PurchaseCredit = GetPurchaseCredit(lPurchaseCreditID, typConnection)
        Try
            With typPurchaseCredit
                ' Exit Try skips every detail load but still reaches the Return, so the caller
                ' gets the empty credit back.
                If .ID = 0 Then Exit Try
                ' Keeps the status as it was read, separate from StatusID, which later code may
                ' change.
                ._OrigStatusID = .StatusID

                Dim dtvLines As DataView = clsPurchaseCreditLine.GetPurchaseCreditLines(.ID, typConnection)
                If dtvLines IsNot Nothing Then
                    ' A view with no rows gives ReDim (-1), which is an empty array. A Nothing
                    ' view leaves the array as it was.
                    ReDim .PurchaseCreditLines(dtvLines.Count - 1)
                    For iRow As Integer = 0 To dtvLines.Count - 1
                        ' The view and the row index are passed, so the line is built from that
                        ' row of the view.
                        .PurchaseCreditLines(iRow) = clsPurchaseCreditLine.Populate_PurchaseCreditLine(dtvLines, typConnection, iRow)
                    Next
                End If

                Dim dtvCharges As DataView = clsPurchaseCreditExtraCharges.GetPurchaseCreditExtraChargesDV(.ID, typConnection)
                If dtvCharges IsNot Nothing Then
                    ReDim .PurchaseCreditExtraCharges(dtvCharges.Count - 1)
                    For iRow As Integer = 0 To dtvCharges.Count - 1
                        .PurchaseCreditExtraCharges(iRow) = clsPurchaseCreditExtraCharges.Populate_PurchaseCreditExtraCharges(dtvCharges, typConnection, iRow)
                    Next
                End If

                .PackageLines = clsPurchaseCreditPackage.GetPurchaseCreditPackage(.ID, typConnection)
                ' A Nothing result is replaced with an empty list, so the property is never
                ' Nothing after this step.
                If .PackageLines Is Nothing Then .PackageLines = New List(Of cls_PurchaseCreditPackage)

                ' The address is looked up only when an address ID is set.
                If .ReceiverAddressID > 0 Then clsAddress.GetAddress(typConnection, .ReceiverAddressID, .ReceiverAddress)
            End With
        Catch ex As Exception
            ' An exception partway through leaves the steps before it in place and skips the rest.
            ' For example, a failure on the charges still returns the lines.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseCredit
    End Function

    ''' <summary>
    ''' Marks one of the credit's documents printed: sFieldName is RequestPrinted,
    ''' PickingSlipPrinted or DespatchDocketPrinted. A status other than None also moves the credit
    ''' to that status. False when the name is none of those or the update fails.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(ByVal lPurchaseCreditID As Long, ByVal sFieldName As String, ByVal typConnection As clsConnectionVars, Optional ByVal eStatus As ePurchaseCreditStatus = ePurchaseCreditStatus.None) As Boolean
        Try
            ' The field name is placed straight into the SQL text, so only these three names get
            ' through. Any other name returns False before the database is touched.
            Select Case sFieldName
                Case "RequestPrinted", "PickingSlipPrinted", "DespatchDocketPrinted"
                Case Else
                    Return False
            End Select
            Dim hshParameters As New Hashtable
            ' Every call also stamps LastUpdated and the current user, whatever flag is set.
            Dim sSQL As String = "UPDATE [PurchaseCredit] SET [" & sFieldName & "] = @Printed, [LastUpdated] = @LastUpdated, [LastUpdatedByID] = @UserID"
            ' The flag is stored as the integer value of YesNoType.Yes.
            hshParameters.Add("@Printed", CInt(YesNoType.Yes))
            hshParameters.Add("@LastUpdated", Now)
            hshParameters.Add("@UserID", typConnection.chlHandler.UserID)
            ' With the default None, the status column is not part of the UPDATE.
            If eStatus <> ePurchaseCreditStatus.None Then
                sSQL &= ", [StatusID] = @StatusID"
                ' The enum is turned into the stored status ID through GetStatusID.
                hshParameters.Add("@StatusID", clsPurchaseCreditStatusVar.GetStatusID(eStatus, typConnection))
            End If
            ' The WHERE clause is appended last, after the optional status clause, so the SET list
            ' stays in one piece.
            sSQL &= " WHERE [ID] = @ID"
            hshParameters.Add("@ID", lPurchaseCreditID)
            ' When ExecSQL fails, the connector's error is reported and the method falls through
            ' to Return False.
            If typConnection.dbcConnector.ExecSQL(sSQL, hshParameters) Then Return True
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Each property is set from its column through ColumnValue, so a missing column or a NULL
    ''' gives the default shown. Rows from tables lacking some columns still map.
    ''' </summary>
    Private Shared Function Populate_PurchaseCredit(ByVal rowData As DataRow) As cls_PurchaseCredit
        Dim typPurchaseCredit As New cls_PurchaseCredit
        With typPurchaseCredit
            .ID = CLng(ColumnValue(rowData, "ID", 0))
            .CreditNo = CStr(ColumnValue(rowData, "CreditNo", ""))
            .ChargedID = CLng(ColumnValue(rowData, "ChargedID", 0))
            ' The enum and flag fields pass their own current value as the default. A NULL or
            ' absent column therefore keeps whatever the new object starts with.
            .Charged = CType(ColumnValue(rowData, "Charged", .Charged), ePurchaseCreditCharged)
            .ReasonID = CLng(ColumnValue(rowData, "ReasonID", 0))
            .StatusID = CLng(ColumnValue(rowData, "StatusID", 0))
            .FinancialStatusID = CLng(ColumnValue(rowData, "FinancialStatusID", 0))
            .PrincipalID = CLng(ColumnValue(rowData, "PrincipalID", 0))
            .WarehouseID = CLng(ColumnValue(rowData, "WarehouseID", 0))
            .PurchaseOrderID = CLng(ColumnValue(rowData, "PurchaseOrderID", 0))
            .SupplierID = CLng(ColumnValue(rowData, "SupplierID", 0))
            .Reference = CStr(ColumnValue(rowData, "Reference", ""))
            .ReceiverManFlag = CType(ColumnValue(rowData, "ReceiverManFlag", .ReceiverManFlag), YesNoType)
            .ReceiverID = CLng(ColumnValue(rowData, "ReceiverID", 0))
            .ReceiverName = CStr(ColumnValue(rowData, "ReceiverName", ""))
            .ReceiverAddressID = CLng(ColumnValue(rowData, "ReceiverAddressID", 0))
            .ReceiverContactName = CStr(ColumnValue(rowData, "ReceiverContactName", ""))
            .ReceiverTelephoneNo = CStr(ColumnValue(rowData, "ReceiverTelephoneNo", ""))
            .ReceiverAreaID = CLng(ColumnValue(rowData, "ReceiverAreaID", 0))
            ' NULL or absent dates come back as Date.MinValue.
            .CreditDate = CDate(ColumnValue(rowData, "CreditDate", Date.MinValue))
            .DespatchDate = CDate(ColumnValue(rowData, "DespatchDate", Date.MinValue))
            .InvoiceDate = CDate(ColumnValue(rowData, "InvoiceDate", Date.MinValue))
            .DeliverByDate = CDate(ColumnValue(rowData, "DeliverByDate", Date.MinValue))
            .AllowEarlyFlag = CType(ColumnValue(rowData, "AllowEarlyFlag", .AllowEarlyFlag), YesNoType)
            .Instructions = CStr(ColumnValue(rowData, "Instructions", ""))
            .CarrierID = CLng(ColumnValue(rowData, "CarrierID", 0))
            .ConsignmentRef = CStr(ColumnValue(rowData, "ConsignmentRef", ""))
            .Notes = CStr(ColumnValue(rowData, "Notes", ""))
            .DespatchNotes = CStr(ColumnValue(rowData, "DespatchNotes", ""))
            ' Amounts are converted to Double. A NULL amount reads as 0.
            .SubTotal = CDbl(ColumnValue(rowData, "SubTotal", 0))
            .TotalExtraCharges = CDbl(ColumnValue(rowData, "TotalExtraCharges", 0))
            .Tax = CDbl(ColumnValue(rowData, "Tax", 0))
            .TotalAmount = CDbl(ColumnValue(rowData, "TotalAmount", 0))
            .EnteredByID = CLng(ColumnValue(rowData, "EnteredByID", 0))
            .RequestedByID = CLng(ColumnValue(rowData, "RequestedByID", 0))
            .AcceptedByID = CLng(ColumnValue(rowData, "AcceptedByID", 0))
            .DespatchedByID = CLng(ColumnValue(rowData, "DespatchedByID", 0))
            .LastUpdatedByID = CLng(ColumnValue(rowData, "LastUpdatedByID", 0))
            .LastUpdated = CDate(ColumnValue(rowData, "LastUpdated", Date.MinValue))
            .InvoiceID = CLng(ColumnValue(rowData, "InvoiceID", 0))
            .RequestPrinted = CType(ColumnValue(rowData, "RequestPrinted", .RequestPrinted), YesNoType)
            .PickingSlipPrinted = CType(ColumnValue(rowData, "PickingSlipPrinted", .PickingSlipPrinted), YesNoType)
            .DespatchDocketPrinted = CType(ColumnValue(rowData, "DespatchDocketPrinted", .DespatchDocketPrinted), YesNoType)
        End With
        Return typPurchaseCredit
    End Function

    ''' <summary>The column's value, or oDefault where the table has no such column or it is NULL.</summary>
    Private Shared Function ColumnValue(ByVal rowData As DataRow, ByVal sColumn As String, ByVal oDefault As Object) As Object
        ' The Contains test runs first, and OrElse stops there when it fails. Indexing a column
        ' the table lacks would throw.
        If Not rowData.Table.Columns.Contains(sColumn) OrElse IsDBNull(rowData(sColumn)) Then Return oDefault
        Return rowData(sColumn)
    End Function

End Class
