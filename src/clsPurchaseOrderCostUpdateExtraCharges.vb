Imports ICS_Enums
''' <summary>
''' Shared helpers only; the class holds no state. Each method reports errors through
''' typConnection.chlHandler rather than throwing.
''' </summary>
Public Class clsPurchaseOrderCostUpdateExtraCharges
    ''' <summary>
    ''' Takes from data set and populates structure
    ''' </summary>
    ''' <param name="rowExtraCharge"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>This should be called after the data has been retrieved from the db (generally through a call to GetSQL_PurchaseOrderCostUpdateExtraCharges)</remarks>
    Public Shared Function Populate_PurchaseOrderCostUpdateExtraCharges(rowExtraCharge As DataRowView, typConnection As clsConnectionVars) As cls_PurchaseOrderCostUpdateExtraCharges
        ' On an exception this object is still returned. Fields after the failing column keep
        ' their defaults, and a DBNull column is one way to raise that exception.
        Dim typPurchaseOrderCostUpdateExtraCharges As New cls_PurchaseOrderCostUpdateExtraCharges
        Try   'fill the values 
            With rowExtraCharge
                typPurchaseOrderCostUpdateExtraCharges.ID = .Item("ID")
                typPurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID = .Item("PurchaseOrderCostUpdateID")
                typPurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID = .Item("CreditorInvoiceID")
                typPurchaseOrderCostUpdateExtraCharges.ExtraChargeID = .Item("ExtraChargeID")
                typPurchaseOrderCostUpdateExtraCharges.ChargeAmount = .Item("ChargeAmount")
                typPurchaseOrderCostUpdateExtraCharges.ApportionMethodID = .Item("ApportionMethodID")

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostUpdateExtraCharges
    End Function

    ''' <summary>
    ''' Saves a single structure
    ''' </summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges">Structure to be saved</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>True - save OK / False - error</returns>
    Public Shared Function UpdatePurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As clsConnectionVars) As Boolean
        Dim bolRecordsSaved As Boolean = False  'assume failure
        Try
            Dim sSQL As String = ""

            ' This method owns its transaction. Do not call it while another transaction is open
            ' on the same connector.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_PurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges, typConnection)
            bolRecordsSaved = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit is attempted only if the statement succeeded. A failed commit also leads
            ' to the rollback below.
            If bolRecordsSaved Then bolRecordsSaved = typConnection.dbcConnector.CommitTransaction()

            If Not bolRecordsSaved Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolRecordsSaved
    End Function

    ''' <summary>
    ''' Inserts a single structure
    ''' </summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges">Structure to be saved</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>True - save OK / False - error</returns>
    Public Shared Function InsertPurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As clsConnectionVars) As Boolean
        Dim bolRecordsSaved As Boolean = False  'assume failure
        Try
            Dim sSQL As String = ""

            ' This method owns its transaction. Do not call it while another transaction is open
            ' on the same connector.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_PurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges, typConnection)
            bolRecordsSaved = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit is attempted only if the statement succeeded. A failed commit also leads
            ' to the rollback below.
            If bolRecordsSaved Then bolRecordsSaved = typConnection.dbcConnector.CommitTransaction()

            If Not bolRecordsSaved Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The stored error is cleared once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolRecordsSaved
    End Function

    ''' <summary>
    ''' Saves the extra Charges for a cost update
    ''' </summary>
    ''' <param name="typPurchaseOrderCostUpdate">Cost update to save the extra charges for</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>True - save OK / False - error</returns>
    Public Shared Function SavePurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, typConnection As clsConnectionVars) As Boolean
        ' The caller must have begun the transaction and must commit or roll it back. This method
        ' never does either, and on a failed statement it returns False with the transaction still
        ' open.
        Try 'unexpected error.... 
            Dim sSQL As String = ""

            ''first delete any that have been deleted
            Dim lstIDsToKeep As New List(Of Long)
            For Each Charge As cls_PurchaseOrderCostUpdateExtraCharges In typPurchaseOrderCostUpdate.ExtraCharges
                ' Only IDs above zero are kept. Any ID of zero or less is treated as a new row and
                ' inserted in the loop below.
                If Charge.ID > 0 Then lstIDsToKeep.Add(Charge.ID)
            Next
            ' The delete runs before any insert, so rows added below cannot match it. When no
            ' charge has an ID above zero, every row for this cost update is deleted.
            sSQL = "DELETE FROM PurchaseOrderCostUpdateExtraCharges WHERE PurchaseOrderCostUpdateID = " & typPurchaseOrderCostUpdate.ID
            If lstIDsToKeep.Count > 0 Then sSQL &= " AND ID NOT IN (" & String.Join(",", lstIDsToKeep) & ")"
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False

            For Each typExtraCharge As cls_PurchaseOrderCostUpdateExtraCharges In typPurchaseOrderCostUpdate.ExtraCharges
                ' This links each charge to the parent's ID. The parent's ID must already be set,
                ' or the inserts carry the wrong PurchaseOrderCostUpdateID.
                typExtraCharge.PurchaseOrderCostUpdateID = typPurchaseOrderCostUpdate.ID
                If typExtraCharge.ID < 1 Then
                    sSQL = GetSQL_Insert_PurchaseOrderCostUpdateExtraCharges(typExtraCharge, typConnection)
                Else
                    sSQL = GetSQL_Update_PurchaseOrderCostUpdateExtraCharges(typExtraCharge, typConnection)
                End If
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks whether a specified invoice is already on a cost update
    ''' </summary>
    ''' <param name="lCreditorInvoiceID">Invoice to check</param>
    ''' <param name="lExceptID">Cost update to ignore</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>True - invoice is already in a cost update / False - Invoice is not yet in a cost update</returns>
    Public Shared Function IsInvoiceInCostUpdate(lCreditorInvoiceID As Long, lExceptID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            ' TOP 1 is used because only the existence of a matching row matters.
            strSQL = "SELECT TOP 1 PurchaseOrderCostUpdate.ID FROM PurchaseOrderCostUpdateExtraCharges "
            strSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID"
            strSQL &= " WHERE PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID = " & lCreditorInvoiceID
            ' This leaves out the cost update being edited, so its own charges do not count as a
            ' clash.
            strSQL &= " AND PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID <> " & lExceptID
            ' Cost updates whose StatusID equals the value looked up for
            ' PURCHASE_COST_UPDATE_STATUS are ignored. The same lookup is used in
            ' AreInvoicesInCostUpdate, so the two checks must stay in step.
            strSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", 3, CType(4, ManageParameters.ReturnTypes), False)
            Dim dtsOrderCheck As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' A False from DatasetIsEmpty means at least one row came back, so the invoice sits on
            ' another cost update.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOrderCheck)
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This is reached only after an error. Returning True makes the caller treat the invoice
        ' as already used.
        Return True
    End Function
    ''' <summary>
    ''' Checks whether any of the specified invoices are already on a cost update
    ''' </summary>
    ''' <param name="lstCreditorInvoiceID">Invoices to check</param>
    ''' <param name="lExceptID">Cost update to ignore</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <param name="sInvoicesFound">Returns a string of the invoice numbers that are already linked to other cost update orders</param>
    ''' <returns>True - one of the invoices are already in a cost update / False - No invoices have been invoiced yet</returns>
    Public Shared Function AreInvoicesInCostUpdate(lstCreditorInvoiceID As List(Of Long), lExceptID As Long, typConnection As clsConnectionVars, ByRef sInvoicesFound As String) As Boolean
        Try
            Dim strSQL As String = ""
            ' DISTINCT lists an invoice once even when it appears on several other cost updates.
            strSQL = "SELECT DISTINCT PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID, FMS_CreditorInvoice.InvoiceNo "
            strSQL &= " FROM PurchaseOrderCostUpdateExtraCharges "
            strSQL &= " INNER JOIN FMS_CreditorInvoice ON FMS_CreditorInvoice.ID = PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID "
            strSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID "
            strSQL &= " WHERE PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID IN (" & String.Join(",", lstCreditorInvoiceID) & ") "
            strSQL &= " AND PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID <> " & lExceptID
            strSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", 3, CType(4, ManageParameters.ReturnTypes), False)
            Dim dtsOrderCheck As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOrderCheck)
                Case DBConnector.TrueFalseErrorType.False
                    Dim iCount As Integer
                    For Each drRow As DataRow In dtsOrderCheck.Tables(0).Rows
                        iCount += 1
                        ' Each number is prefixed with a newline, so the text always starts with a
                        ' line break.
                        sInvoicesFound &= vbNewLine & drRow.Item("InvoiceNo").ToString
                        ' The check runs after the number is added. For example, with 8 matching
                        ' invoices, six numbers are listed and then "...".
                        If iCount > 5 Then
                            sInvoicesFound &= vbNewLine & "..."
                            Exit For
                        End If
                    Next
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Returning True makes the caller treat the invoices as in use and stops the save.
            Return True 'prevents changes being saved if theres an error
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates sql INSERT statement for the supplied structure
    ''' </summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges">Structure to be inserted</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>String containing SQL INSERT statement</returns>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try   'start off the sql string 
            Dim typ As cls_PurchaseOrderCostUpdateExtraCharges = typPurchaseOrderCostUpdateExtraCharges
            ' ID is not listed, so the database assigns it. The object's ID is not updated here.
            sSQL = " INSERT INTO [PurchaseOrderCostUpdateExtraCharges] "
            sSQL &= " ( "
            sSQL &= "  [PurchaseOrderCostUpdateID] "
            sSQL &= ", [CreditorInvoiceID] "
            sSQL &= ", [ExtraChargeID] "
            sSQL &= ", [ChargeAmount] "
            sSQL &= ", [ApportionMethodID] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= "  " & typ.PurchaseOrderCostUpdateID
            sSQL &= ", " & typ.CreditorInvoiceID
            sSQL &= ", " & typ.ExtraChargeID
            sSQL &= ", " & Convert.ToString(typ.ChargeAmount, System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", " & typ.ApportionMethodID
            sSQL &= " ) "
            typ = Nothing

        Catch ex As Exception
            ' On failure the caller gets a statement that runs LogCriticalError instead of the
            ' insert. A caller executing it sees no insert happen.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Creates sql UPDATE statement for the supplied structure
    ''' </summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges">Structure to be updated</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>String containing SQL UPDATE statement</returns>
    Public Shared Function GetSQL_Update_PurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try   'start off the sql string 
            Dim typ As cls_PurchaseOrderCostUpdateExtraCharges = typPurchaseOrderCostUpdateExtraCharges
            sSQL = " UPDATE [PurchaseOrderCostUpdateExtraCharges] "
            sSQL &= " SET "
            ' Every column is rewritten, including PurchaseOrderCostUpdateID. The object must be
            ' fully populated, not just the changed fields.
            sSQL &= "  [PurchaseOrderCostUpdateID] = " & typ.PurchaseOrderCostUpdateID
            sSQL &= ", [CreditorInvoiceID] = " & typ.CreditorInvoiceID
            sSQL &= ", [ExtraChargeID] = " & typ.ExtraChargeID
            sSQL &= ", [ChargeAmount] = " & Convert.ToString(typ.ChargeAmount, System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [ApportionMethodID] = " & typ.ApportionMethodID
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typ.ID
            typ = Nothing

        Catch ex As Exception
            ' On failure the caller gets a statement that runs LogCriticalError instead of the
            ' update.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Creates sql DELETE statement for the supplied structure
    ''' </summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges">Structure to be deleted</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>String containing SQL DELETE statement</returns>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try   'start off the sql string 
            sSQL = " DELETE [PurchaseOrderCostUpdateExtraCharges] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPurchaseOrderCostUpdateExtraCharges.ID
        Catch ex As Exception
            ' On failure the caller gets a statement that runs LogCriticalError instead of the
            ' delete.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Retrieves either a single record or all relevant records
    ''' </summary>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <param name="sCondition">Condition for sql statement (record id for a single record)</param>
    ''' <returns>String containing SQL SELECT statement</returns>
    Public Shared Function GetSQL_PurchaseOrderCostUpdateExtraCharges(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try   'start off the sql string 
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PurchaseOrderCostUpdateID] "
            sSQL &= ", [CreditorInvoiceID] "
            sSQL &= ", [ExtraChargeID] "
            sSQL &= ", [ChargeAmount] "
            sSQL &= ", [ApportionMethodID] "
            sSQL &= " FROM [PurchaseOrderCostUpdateExtraCharges] "
            ' sCondition is appended as given. It must include its own WHERE keyword. An empty
            ' condition selects every row in the table.
            sSQL &= sCondition
        Catch ex As Exception
            ' On failure the caller gets a statement that runs LogCriticalError instead of the
            ' select.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
