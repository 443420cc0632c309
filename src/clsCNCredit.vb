' Loads, saves and deletes credit-note headers in the TMS_CNCredit table by building SQL text and
' running it through the connection's dbcConnector. Reads go from GetTMS_CNCredit to
' GetSQL_TMS_CNCredit, then Populate_TMS_CNCredit, then PopulateDebtor, and optionally to the
' credit-note lines. Inserts and updates open a transaction on the connector and write the header.
' They then save the lines through clsCNCreditLine in that same transaction and commit only when
' every step succeeds. Failures are reported through chlHandler.Err_Handler rather than rethrown,
' so callers get a blank object, an empty string or False. GetDetails serves the text-box lookup
' interface by resolving an ID or a credit number to a single record.
Imports DBConnector

Public Class clsCNCredit
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Attaches the debtor described by DebtorID: a DebtorID of 0 gets a new empty cls_Debtor, and
    ''' any other value is loaded through clsDebtor.GetDebtor. An exception is reported and not
    ''' rethrown, so Debtor keeps whatever had been assigned before the failure.
    ''' </summary>
    Public Shared Sub PopulateDebtor(ByVal typCNCredit As cls_TMS_CNCredit, ByVal typConnection As clsConnectionVars)
        Try
            If typCNCredit.DebtorID = 0 Then
                typCNCredit.Debtor = New cls_Debtor
            Else
                typCNCredit.Debtor = clsDebtor.GetDebtor(typCNCredit.DebtorID, typConnection, True, False)
                With typCNCredit.Debtor
                    ' The postal address is filled only after the debtor itself is loaded, because
                    ' its PostalAddressID comes from that load.
                    clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Copies row lRow of the first table into a new object. lRow defaults to 0, the first row. An
    ''' empty dataset returns the blank object. On a query error or exception the error is reported,
    ''' and the object is still returned with whatever fields were set before the failure.
    ''' </summary>
    Public Shared Function Populate_TMS_CNCredit(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_CNCredit

        Dim typTMS_CNCredit As New cls_TMS_CNCredit
        Try

            ' DatasetIsEmpty gives three results: True means no rows, False means rows are
            ' present, and Error means the query failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    ' no data in dataset : do nothing
                Case TrueFalseErrorType.False
                    Dim drRow As DataRow
                    drRow = dtsDataset.Tables(0).Rows(lRow)
                    typTMS_CNCredit.ID = drRow.Item("ID")
                    typTMS_CNCredit.ConsignCreditNo = drRow.Item("ConsignCreditNo").ToString
                    typTMS_CNCredit.DebtorID = drRow.Item("DebtorID")
                    ' Only the three date columns are checked for DBNull, and a null date leaves
                    ' the field at its default. Text columns go through ToString, which turns
                    ' DBNull into an empty string.
                    If Not IsDBNull(drRow.Item("CreditDate")) Then
                        typTMS_CNCredit.CreditDate = drRow.Item("CreditDate")
                    End If
                    typTMS_CNCredit.CustomerReference = drRow.Item("CustomerReference").ToString
                    typTMS_CNCredit.CreditScopeID = drRow.Item("CreditScopeID")
                    typTMS_CNCredit.CreditInvoiceID = drRow.Item("CreditInvoiceID")
                    typTMS_CNCredit.ConsignmentID = drRow.Item("ConsignmentID")
                    typTMS_CNCredit.CreditReasonID = drRow.Item("CreditReasonID")
                    typTMS_CNCredit.SubTotal = drRow.Item("SubTotal")
                    typTMS_CNCredit.Tax = drRow.Item("Tax")
                    typTMS_CNCredit.Total = drRow.Item("Total")
                    typTMS_CNCredit.Notes = drRow.Item("Notes").ToString
                    typTMS_CNCredit.StatusID = drRow.Item("StatusID")
                    If Not IsDBNull(drRow.Item("LastUpdated")) Then
                        typTMS_CNCredit.LastUpdated = drRow.Item("LastUpdated")
                    End If
                    typTMS_CNCredit.LastUserID = drRow.Item("LastUserID")
                    typTMS_CNCredit.EnteredByUserID = drRow.Item("EnteredByUserID")
                    If Not IsDBNull(drRow.Item("WhenCreated")) Then
                        typTMS_CNCredit.WhenCreated = drRow.Item("WhenCreated")
                    End If
                    typTMS_CNCredit.InvoiceID = drRow.Item("InvoiceID")
                    typTMS_CNCredit.Reference = drRow.Item("Reference").ToString
                    ' CustomerManAddress is read as text and then converted with CInt, so "1"
                    ' becomes 1. A value that is not numeric makes CInt throw, and the Catch below
                    ' handles it.
                    typTMS_CNCredit.CustomerManAddress = CInt(drRow.Item("CustomerManAddress").ToString)
                    typTMS_CNCredit.CustomerAddress = drRow.Item("CustomerAddress").ToString
                    typTMS_CNCredit.CustomerContactName = drRow.Item("CustomerContactName").ToString
                    typTMS_CNCredit.CustomerName = drRow.Item("CustomerName").ToString

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_TMS_CNCredit = typTMS_CNCredit
    End Function
    ''' <summary>
    ''' Returns True only when the header update, the line save and the commit all succeed. On the
    ''' first failure the transaction is rolled back and the connector's last error is reported, so
    ''' a partial save is not left behind.
    ''' </summary>
    Public Shared Function UpdateTMS_CNCredit(ByVal typTMS_CNCredit As cls_TMS_CNCredit, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnFlag As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TMS_CNCredit(typTMS_CNCredit, typConnection)
            blnFlag = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The lines are saved inside the same transaction, so a failed line save also undoes
            ' the header update.
            If blnFlag Then blnFlag = clsCNCreditLine.SaveCNCreditLines(typTMS_CNCredit, typConnection)
            If blnFlag Then blnFlag = typConnection.dbcConnector.CommitTransaction
            If Not blnFlag Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        UpdateTMS_CNCredit = blnFlag
    End Function

    ''' <summary>
    ''' Returns the ConsignCreditNo of the new record, or "" if any step fails. The number is
    ''' generated in SQL within the same batch as the INSERT. The new ID is set on the object before
    ''' the lines are saved with it. The number is read back only after the commit.
    ''' </summary>
    Public Shared Function InsertTMS_CNCredit(ByVal typTMS_CNCredit As cls_TMS_CNCredit, ByVal typConnection As clsConnectionVars) As String

        Dim sConsignCreditNo As String = ""
        Try
            Dim sSQL As String = ""
            Dim blnFlag As Boolean = False
            typConnection.dbcConnector.BeginTransaction()
            ' The insert text from GetSQL_Insert_TMS_CNCredit refers to @ConsignCreditNo, so this
            ' DECLARE and SET must be in the same batch, ahead of the insert.
            sSQL = "DECLARE @ConsignCreditNo as nvarchar(20)" & vbNewLine
            sSQL &= "SET @ConsignCreditNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "CONSIGNMENT_CREDIT", "", "", False, "", 0, False) & ")" & vbNewLine
            sSQL &= GetSQL_Insert_TMS_CNCredit(typTMS_CNCredit, typConnection)
            blnFlag = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Identity is read straight after the insert runs, before the line save executes any
            ' further statements.
            If blnFlag Then typTMS_CNCredit.ID = typConnection.dbcConnector.Identity
            If blnFlag Then blnFlag = clsCNCreditLine.SaveCNCreditLines(typTMS_CNCredit, typConnection)
            If blnFlag Then blnFlag = typConnection.dbcConnector.CommitTransaction()
            ' This read-back runs after the commit, outside the transaction. If it finds no row,
            ' "" is returned even though the record was committed.
            If blnFlag Then
                'Get ConsignCreditNo
                sSQL = "SELECT ConsignCreditNo FROM TMS_CNCredit WHERE ID = " & CStr(typTMS_CNCredit.ID)
                Dim dts_GetID As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dts_GetID) = TrueFalseErrorType.False Then
                    sConsignCreditNo = dts_GetID.Tables(0).Rows(0).Item("ConsignCreditNo").ToString
                End If
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        InsertTMS_CNCredit = sConsignCreditNo
    End Function

    ''' <summary>
    ''' Builds the INSERT text with values inlined: numbers through CStr, strings through Str2SQL
    ''' and the credit date through Date2SQL. LastUpdated and WhenCreated come from the server's
    ''' getdate(), not from the object. On an exception the text becomes an EXEC LogCriticalError
    ''' call, and the caller runs that in place of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNCredit(ByVal typTMS_CNCredit As cls_TMS_CNCredit, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typTMS_CNCredit
                sSQL = " INSERT INTO [TMS_CNCredit] "
                sSQL &= " ( "
                sSQL &= "  [ConsignCreditNo] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [CreditDate] "
                sSQL &= ", [CustomerReference] "
                sSQL &= ", [CreditScopeID] "
                sSQL &= ", [CreditInvoiceID] "
                sSQL &= ", [ConsignmentID] "
                sSQL &= ", [CreditReasonID] "
                sSQL &= ", [SubTotal] "
                sSQL &= ", [Tax] "
                sSQL &= ", [Total] "
                sSQL &= ", [Notes] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [EnteredByUserID] "
                sSQL &= ", [WhenCreated] "
                sSQL &= ", [InvoiceID] "
                sSQL &= ", [Reference] "
                sSQL &= ", [CustomerManAddress] "
                sSQL &= ", [CustomerAddress] "
                sSQL &= ", [CustomerContactName] "
                sSQL &= ", [CustomerName] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' @ConsignCreditNo is not declared here, so the caller has to prepend its DECLARE
                ' and SET, as InsertTMS_CNCredit does.
                sSQL &= " @ConsignCreditNo "
                sSQL &= ", " & CStr(.DebtorID)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CreditDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQL &= ", " & CStr(.CreditScopeID)
                sSQL &= ", " & CStr(.CreditInvoiceID)
                sSQL &= ", " & CStr(.ConsignmentID)
                sSQL &= ", " & CStr(.CreditReasonID)
                sSQL &= ", " & CStr(.SubTotal)
                sSQL &= ", " & CStr(.Tax)
                sSQL &= ", " & CStr(.Total)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & CStr(.StatusID)
                sSQL &= ", getdate() "
                sSQL &= ", " & CStr(.LastUserID)
                sSQL &= ", " & CStr(.EnteredByUserID)
                sSQL &= ", getdate() "
                sSQL &= ", " & CStr(.InvoiceID)
                ' A Reference that is blank or only spaces falls back to the generated number. For
                ' example, a Reference of "  " stores the value of @ConsignCreditNo.
                If .Reference.Trim = "" Then
                    sSQL &= ", @ConsignCreditNo "
                Else
                    sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                End If
                sSQL &= ", " & CStr(.CustomerManAddress)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_TMS_CNCredit = sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE keyed on ID. EnteredByUserID and WhenCreated are not in the SET list, so
    ''' they keep the values written at insert. LastUpdated is always set from the server clock. On
    ''' an exception the caller receives the LogCriticalError call instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNCredit(ByVal typTMS_CNCredit As cls_TMS_CNCredit, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typTMS_CNCredit
                sSQL = " UPDATE [TMS_CNCredit] "
                sSQL &= " SET "
                sSQL &= "  [ConsignCreditNo] = " & typConnection.dbcConnector.Str2SQL(.ConsignCreditNo)
                sSQL &= ", [DebtorID] = " & CStr(.DebtorID)
                sSQL &= ", [CreditDate] = " & typConnection.dbcConnector.Date2SQL(.CreditDate)
                sSQL &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQL &= ", [CreditScopeID] = " & CStr(.CreditScopeID)
                sSQL &= ", [CreditInvoiceID] = " & CStr(.CreditInvoiceID)
                sSQL &= ", [ConsignmentID] = " & CStr(.ConsignmentID)
                sSQL &= ", [CreditReasonID] = " & CStr(.CreditReasonID)
                sSQL &= ", [SubTotal] = " & CStr(.SubTotal)
                sSQL &= ", [Tax] = " & CStr(.Tax)
                sSQL &= ", [Total] = " & CStr(.Total)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [StatusID] = " & CStr(.StatusID)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & CStr(.LastUserID)
                sSQL &= ", [CustomerManAddress] = " & CStr(.CustomerManAddress)
                sSQL &= ", [CustomerAddress] = " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                sSQL &= ", [CustomerContactName] = " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                sSQL &= ", [CustomerName] = " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                sSQL &= ", [InvoiceID] = " & CStr(.InvoiceID)
                ' This mirrors the insert rule: a blank Reference takes the record's
                ' ConsignCreditNo, here from the object because the number already exists.
                If .Reference.Trim = "" Then
                    sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.ConsignCreditNo)
                Else
                    sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                End If
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_TMS_CNCredit = sSQL
    End Function
    ''' <summary>
    ''' Returns the header DELETE followed by the line-delete SQL from clsCNCreditLine as one batch.
    ''' Nothing is executed here; the caller runs the text, for example inside its own transaction.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNCredit(ByVal lCNCreditID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_CNCredit] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(lCNCreditID)
            'Now delete the Credit Note lines
            sSQL &= clsCNCreditLine.GetSQL_Delete_TMS_CNCreditLine(lCNCreditID, typConnection)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_TMS_CNCredit = sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must carry its own leading
    ''' space and keyword, for example " WHERE [ID] = 5". An empty condition selects every row. The
    ''' column list matches what Populate_TMS_CNCredit reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNCredit(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ConsignCreditNo] "
            sSQL &= ", [DebtorID] "
            sSQL &= ", [CreditDate] "
            sSQL &= ", [CustomerReference] "
            sSQL &= ", [CreditScopeID] "
            sSQL &= ", [CreditInvoiceID] "
            sSQL &= ", [ConsignmentID] "
            sSQL &= ", [CreditReasonID] "
            sSQL &= ", [SubTotal] "
            sSQL &= ", [Tax] "
            sSQL &= ", [Total] "
            sSQL &= ", [Notes] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [EnteredByUserID] "
            sSQL &= ", [WhenCreated] "
            sSQL &= ", [InvoiceID] "
            sSQL &= ", [Reference] "
            sSQL &= ", [CustomerManAddress] "
            sSQL &= ", [CustomerAddress] "
            sSQL &= ", [CustomerContactName] "
            sSQL &= ", [CustomerName] "
            sSQL &= " FROM [TMS_CNCredit] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_TMS_CNCredit = sSQL
    End Function
    ''' <summary>
    ''' Changes the status only when the row still holds the expected current status. For example,
    ''' ID 12, new status 3 and existing status 2 updates row 12 only if its StatusID is 2.
    ''' Otherwise no row changes, and the SQL does not raise an error.
    ''' </summary>
    Public Shared Function GetSQL_Update_CNCreditFinStatus(ByVal lCNCreditID As Long, ByVal lStatusID As Long,
                                                           ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE TMS_CNCredit "
            sSQL &= " SET StatusID = " & lStatusID
            sSQL &= " WHERE ID = " & lCNCreditID
            sSQL &= " AND StatusID = " & lExistStatusID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_CNCreditFinStatus = sSQL
    End Function
    ''' <summary>
    ''' Turns the ID into " WHERE [ID] = n" and delegates to the clause overload.
    ''' </summary>
    Public Shared Function GetTMS_CNCredit(ByVal lTMS_CNCreditID As Long, ByVal typConnection As clsConnectionVars, _
                                                 Optional ByVal bPopulateLines As Boolean = False) As cls_TMS_CNCredit

        Dim typTMS_CNCredit As New cls_TMS_CNCredit
        Try
            typTMS_CNCredit = GetTMS_CNCredit(" WHERE [ID] = " & lTMS_CNCreditID, typConnection, bPopulateLines)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetTMS_CNCredit = typTMS_CNCredit
    End Function

    ''' <summary>
    ''' Only the first returned row is used, because Populate_TMS_CNCredit is called without lRow.
    ''' The debtor is always attached, while the lines are loaded only when bPopulateLines is True.
    ''' </summary>
    Public Shared Function GetTMS_CNCredit(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bPopulateLines As Boolean = False) As cls_TMS_CNCredit

        Dim typTMS_CNCredit As New cls_TMS_CNCredit
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_CNCredit(sSearchClause, typConnection)
            typTMS_CNCredit = Populate_TMS_CNCredit(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            PopulateDebtor(typTMS_CNCredit, typConnection)
            If bPopulateLines Then
                clsCNCreditLine.PopulateLines(typTMS_CNCredit, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetTMS_CNCredit = typTMS_CNCredit
    End Function
    ''' <summary>
    ''' For an ID search, the record is found by exact ID. For a Code search, ConsignCreditNo is
    ''' matched. On a single match, sCode and lID are overwritten with the stored values,
    ''' sDescription is cleared, and the result is True. No match, several matches or an error
    ''' return False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            ' TOP 2 is enough to tell a unique match from an ambiguous one without fetching every
            ' duplicate. An ID lookup skips it because ID identifies one row.
            If Not eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " TOP 2 "
            End If
            sSQL &= "  [ID] "
            sSQL &= ", [ConsignCreditNo] "
            sSQL &= " FROM "
            sSQL &= "   [TMS_CNCredit] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [TMS_CNCredit].[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [ConsignCreditNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If

            Dim dtsDataSet As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                        chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' If a code matches two credit notes, two rows come back, so the method
                    ' returns False and leaves the ByRef arguments unchanged.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dtsDataSet.Tables(0).Rows(0).Item("ConsignCreditNo")
                        sDescription = ""
                        lID = dtsDataSet.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception has been caught and reported.
        Return False
    End Function
End Class
