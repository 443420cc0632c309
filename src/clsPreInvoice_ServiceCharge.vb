' Turns service charges into pre-invoice records in two shapes. In the consolidated shape, a
' service charge becomes one pre-invoice line, with one subline for each of its charge lines. In
' the detail shape, a service charge gets its own header, with one line for each charge line.
' AddToConsolidatedPreInvoice writes the consolidated shape directly to the database as one SQL
' batch: the line builder declares @PreInvoiceLineID and the subline builder reads it, so the
' subline text must follow the line text in the same batch. SetPreInvoice_Consolidated and
' SetPreInvoice_Detail instead build in-memory objects from a DataView row, and
' UpdateServiceChargeFinancialStatus later moves the charges they recorded from ReadyForInvoice to
' PreInvoice. Every method reports exceptions through the connection's handler and then returns
' False, an empty string replacement or a partly filled object rather than rethrowing.
Imports DBConnector
Imports AdvancedTextBox
Imports CentralHandlerLibrary

Public Class clsPreInvoice_ServiceCharge

#Region " Add ServiceCharge To PreInvoice "
  ''' <summary>
  ''' Builds the whole batch as one string and returns the result of a single ExecTransaction call,
  ''' or False if building it throws. The totals check, the inserts and the status update therefore
  ''' all travel together.
  ''' </summary>
  Public Shared Function AddToConsolidatedPreInvoice(ByVal lServiceChargeID As Long,
                                                     ByVal lPreInvoiceID As Long,
                                                     ByVal typConnection As clsConnectionVars) As Boolean

    Dim sSQL As String

    Try

      sSQL = ""

      sSQL += " DECLARE @ChargeNo AS NVarchar(200) "
      sSQL += " DECLARE @ErrMessage AS NVarchar(200)"
      ' The message is fetched by the same key that ValidateTotals shows. Its %V1% placeholder is
      ' replaced on the server with the charge number, so the raised text names the offending
      ' service charge.
      sSQL += " SET @ChargeNo = (SELECT ServiceChargeNo FROM WMS_ServiceCharge WHERE ID = " & lServiceChargeID & ")" & vbCrLf
      sSQL += " SET @ErrMessage = (SELECT REPLACE(" & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.GetMLMessage("clsPreInvoice_ServiceCharge_1")) & ", '%V1%', @ChargeNo)) " & vbCrLf

      ' If the lines' totals don't add up to the total then don't allow a preinvoice
      sSQL += " IF EXISTS(SELECT * FROM (SELECT SUM(LineTotal) AS LinesTotal, WMS_ServiceCharge.SubTotal FROM WMS_ServiceChargeLine " & vbCrLf
      ' The derived table has a row only when the charge has lines, so a charge without lines
      ' passes this check. For example, lines of 40 and 60 sum to 100; against a SubTotal of 110 a
      ' row exists and the error is raised.
      sSQL += " INNER JOIN WMS_ServiceCharge ON WMS_ServiceCharge.ID = WMS_ServiceChargeLine.ServiceChargeID " & vbCrLf
      sSQL += " WHERE WMS_ServiceCharge.ID = " & lServiceChargeID & vbCrLf
      sSQL += " GROUP BY WMS_ServiceCharge.ID, WMS_ServiceCharge.SubTotal " & vbCrLf
      sSQL += ") AS Lines WHERE LinesTotal <> SubTotal) " & vbCrLf
      ' Raises the localized message with severity 16, which reaches the client as an error.
      sSQL += "    RAISERROR (@ErrMessage, 16, 1, N'')" & vbCrLf

      ' The insert and the status change run only while the charge is still ReadyForInvoice. A
      ' second call for the same ID finds status PreInvoice, skips the block, and adds no
      ' duplicate line.
      sSQL &= "IF EXISTS(SELECT ID FROM WMS_ServiceCharge WHERE ID = " & lServiceChargeID & " AND StatusID = " & clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice & ") " & vbCrLf
      sSQL &= "BEGIN " & vbCrLf

      ' The returned text declares @PreInvoiceLineID and fills it after the line insert, and the
      ' subline insert reads it. It must therefore stay inside this block, before the status
      ' update.
      sSQL &= GetSQL_CreateInvoiceLine_Consolidated(lServiceChargeID,
                                         lPreInvoiceID,
                                         typConnection) & vbCrLf

      sSQL &= "   UPDATE WMS_ServiceCharge SET StatusID = " & clsWMS_Variables._lServChargeFinStatusID_PreInvoice & " WHERE ID = " & lServiceChargeID & vbCrLf

      sSQL &= "END" & vbCrLf

      Return typConnection.dbcConnector.ExecTransaction(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return False

  End Function


  ' Pre-Invoice Lines

  Private Shared Function GetSQL_CreateInvoiceLine_Consolidated(ByVal lServiceChargeID As Long,
                                                   ByVal lPreInvoiceID As Long,
                                                   ByVal typConnection As clsConnectionVars) As String
    ' Returns SQL text and does not execute it. The text inserts one FMS_PreInvoiceLines row
    ' copied from the service charge header, then appends the subline insert. If building fails,
    ' the text becomes an EXEC LogCriticalError call instead, and that call then runs inside the
    ' caller's batch.
    Dim sSQL As String = ""

    Try
      sSQL += "DECLARE @PreInvoiceLineID AS Bigint "

      sSQL += "INSERT INTO FMS_PreInvoiceLines("
      sSQL += "  PreInvoiceHeaderID "
      sSQL += ", Qty "
      sSQL += ", Amount"
      sSQL += ", Notes "
      sSQL += ", TextField1 "
      sSQL += ", TextField5 "
      ' CustomerReference is stored in TextField5
      sSQL += ", NumField1 "
      sSQL += ", NumField2 "
      sSQL += ", NumField3 "
      sSQL += ", NumField4 "
      sSQL += ", NumField7 "
      sSQL += ", NumField8 "
      sSQL += ", NumField9 "
      sSQL += ", DateField1 "
      sSQL += ", DateField2 "
      sSQL += ") " & vbCrLf
      sSQL += "SELECT "
      ' The header ID is written as a numeric literal, so every row selected here is attached to
      ' lPreInvoiceID.
      sSQL += " " & lPreInvoiceID & " AS PreInvoiceHeaderID "
      sSQL += ", 1 AS Qty "
      sSQL += ", WMS_ServiceCharge.ChargeTotal AS Amount "
      sSQL += ", WMS_ServiceCharge.Notes AS Notes "
      sSQL += ", WMS_ServiceCharge.ServiceChargeNo AS TextField1 "
      sSQL += ", WMS_ServiceCharge.CustomerReference AS TextField5 "
      sSQL += ", WMS_ServiceCharge.ID AS NumField1 "
      sSQL += ", 0 AS NumField2 "
      sSQL += ", WMS_ServiceCharge.Tax AS NumField3 "
      sSQL += ", WMS_ServiceCharge.SubTotal AS NumField4 "
      ' The fixed 0 in NumField2 and 3 in NumField7 match what GetInvoiceLines_Consolidated sets
      ' in memory, so both paths write the same values.
      sSQL += ", " & 3 & " AS NumField7 "
      sSQL += ", WMS_ServiceCharge.WarehouseID AS NumField8 "
      sSQL += ", WMS_ServiceCharge.Generated AS NumField9 "
      sSQL += ", WMS_ServiceCharge.ChargeDate AS DateField1 "
      sSQL += ", WMS_ServiceCharge.ChargeDate AS DateField2 " & vbCrLf

      sSQL += " FROM WMS_ServiceCharge " & vbCrLf
      sSQL += " WHERE WMS_ServiceCharge.ID = " & lServiceChargeID

      ' @@IDENTITY returns the last identity value generated in the session. It must come directly
      ' after the line insert so the sublines point at that new line.
      sSQL &= " SET @PreInvoiceLineID = @@IDENTITY" & vbCrLf

      ' Appended after the SET so that @PreInvoiceLineID already holds the line ID when the
      ' sublines are inserted.
      sSQL &= GetSQL_PreInvoiceSubLines_Consolidated(lServiceChargeID, typConnection)

    Catch ex As Exception

      ' Replaces any partly built text, so the caller's batch runs a logging call in place of the
      ' insert.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  Private Shared Function GetSQL_PreInvoiceSubLines_Consolidated(lServiceChargeID As Long, typConnection As clsConnectionVars) As String
    ' Produces one subline per WMS_ServiceChargeLine of the charge, and no rows if the charge has
    ' none. The text uses @PreInvoiceLineID without declaring it, so it only runs correctly when
    ' placed after the line SQL.
    Dim sSQL As String = ""

    Try

      sSQL = " INSERT INTO FMS_PreInvoiceSublines("
      sSQL += "  PreInvoiceLineID "
      sSQL += ", TextField1"
      sSQL += ", TextField2"
      sSQL += ", TextField3"
      sSQL += ", TextField4"
      sSQL += ", TextField5"
      sSQL += ", NumField1 "
      sSQL += ", NumField2 "

      ' NumField3 is not used in the FMS_PreInvoiceSubLines table,
      ' NumField4 is used instead
      sSQL += ", NumField4 "

      sSQL += ", NumField6 "
      sSQL += ", NumField7 "
      sSQL += ", DocumentLineID "
      sSQL += ", LineID "
      sSQL += ") " & vbCrLf
      sSQL += " SELECT "
      sSQL += "  @PreInvoiceLineID as PreInvoiceLineID "
      ' Every subline is tagged with the _sExtraCharge constant, which Str2SQL turns into a SQL
      ' string literal.
      sSQL += ", " & typConnection.dbcConnector.Str2SQL(clsWMS_Variables._sExtraCharge) & " AS TextField1 "
      sSQL += ", WMS_ServiceChargeLine.Notes AS TextField2 "
      sSQL += ", P_UOM.Code AS TextField3 "
      sSQL += ", P_ChargeType.Description AS TextField4 "
      ' the product group id goes to TextField5
      sSQL += ", WMS_ServiceChargeLine.ProductGroupID AS TextField5 "
      sSQL += ", WMS_ServiceChargeLine.LineTotal as NumField1 "
      sSQL += ", WMS_ServiceChargeLine.Tax AS NumField2 "
      sSQL += ", WMS_ServiceChargeLine.UOMID AS NumField4 "
      sSQL += ", WMS_ServiceChargeLine.ChargeQuantity AS NumField6 "
      sSQL += ", WMS_ServiceChargeLine.ChargeRate AS NumField7 " & vbCrLf
      sSQL += ", WMS_ServiceChargeLine.ID AS DocumentLineID " & vbCrLf
      ' Numbers the sublines from 1 in order of the charge line ID. For example, lines with IDs
      ' 17, 9 and 42 get LineID 2, 1 and 3.
      sSQL += ", ROW_NUMBER() OVER (ORDER BY WMS_ServiceChargeLine.ID) AS LineID"
      sSQL += " FROM WMS_ServiceChargeLine " & vbCrLf
      ' LEFT JOINs keep a charge line even when its UOM or charge type has no Param row;
      ' TextField3 or TextField4 is then NULL.
      sSQL += " LEFT JOIN Param AS P_UOM ON P_UOM.ID = WMS_ServiceChargeLine.UOMID " & vbCrLf
      sSQL += " LEFT JOIN Param AS P_ChargeType ON P_ChargeType.ID = WMS_ServiceChargeLine.ChargeTypeID " & vbCrLf
      sSQL += " WHERE WMS_ServiceChargeLine.ServiceChargeID = " & lServiceChargeID & vbCrLf

    Catch ex As Exception

      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

#End Region

#Region " Retrieve ServiceCharge "

  Public Shared Function GetInvoiceHeader_Detail(ByVal lInvoiceRunTypeID As Long,
                                                 ByVal lInvoiceRecordTypeID As Long,
                                                 ByVal typServiceCharge As cls_WMS_ServiceCharge,
                                                 ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceHeader

    ' Copies the customer, totals and identifiers onto a new header. It reads
    ' typServiceCharge.Customer, which SetPreInvoice_Detail fills with PopulateCustomer
    ' beforehand. On an exception, the partly filled header is still returned.
    Dim typInvoiceHeader As New cls_FMS_PreInvoiceHeader

    Try
      With typInvoiceHeader
        .Type_InvCred = lInvoiceRecordTypeID
        .CustID = typServiceCharge.Customer.ID
        .CustCode = typServiceCharge.Customer.DebtorNo
        .CustName = typServiceCharge.Customer.DebtorName
        .CustContact = typServiceCharge.Customer.OperationalContactPerson
        .CustAddrID = typServiceCharge.Customer.PostalAddressID
        .TotalAmount = typServiceCharge.ChargeTotal
        .TotalTax = typServiceCharge.Tax
        .SubTotal = typServiceCharge.SubTotal
        .TotalExtras = typServiceCharge.ChargeTotal
        ' UpdateServiceChargeFinancialStatus checks this No value to decide that every entry in
        ' _DocumentID is updated.
        .ConsolidateInv = YesNoType.No
        .Notes = typServiceCharge.Notes
        .LanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        .TextField1 = typServiceCharge.ServiceChargeNo
        .TextField5 = typServiceCharge.CustomerReference
        .NumField1 = typServiceCharge.ID
        .NumField3 = typServiceCharge.WarehouseID
        .NumField4 = 3
        .NumField10 = lInvoiceRunTypeID
        .DateField1 = typServiceCharge.ChargeDate
        .DateField2 = typServiceCharge.ChargeDate

        ' Leaves both arrays empty but not Nothing, so callers can grow them by one with ReDim
        ' Preserve based on Length.
        ReDim .InvoiceLines(-1)
        ReDim ._DocumentID(-1)

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typInvoiceHeader
  End Function

  Public Shared Function GetInvoiceLines_Consolidated(ByVal typServiceCharge As cls_WMS_ServiceCharge,
                                                      ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceLines

    ' The in-memory counterpart of the SQL line and subline inserts, using the same field mapping,
    ' except that LineID is not set. If ServiceChargeLines is Nothing, reading Length throws, and
    ' the handler path returns the line without sublines.
    Dim typInvoiceLines As New cls_FMS_PreInvoiceLines

    Try
      ' Get Invoice Lines
      With typInvoiceLines
        .Qty = 1
        .Amount = typServiceCharge.ChargeTotal
        .Notes = typServiceCharge.Notes
        .TextField1 = typServiceCharge.ServiceChargeNo
        .TextField5 = typServiceCharge.CustomerReference
        .NumField1 = typServiceCharge.ID
        .NumField2 = 0
        .NumField3 = typServiceCharge.Tax
        .NumField4 = typServiceCharge.SubTotal
        .NumField7 = 3
        .NumField8 = typServiceCharge.WarehouseID
        .NumField9 = typServiceCharge.Generated
        .DateField1 = typServiceCharge.ChargeDate
        .DateField2 = typServiceCharge.ChargeDate

        ' Sizes the array exactly to the number of lines; zero lines gives ReDim(-1), an empty
        ' array.
        ReDim .InvoiceSublines(typServiceCharge.ServiceChargeLines.Length - 1)

        For lIndex As Integer = 0 To typServiceCharge.ServiceChargeLines.Length - 1
          With typServiceCharge.ServiceChargeLines(lIndex)
            typInvoiceLines.InvoiceSublines(lIndex) = New cls_FMS_PreInvoiceSublines()
            typInvoiceLines.InvoiceSublines(lIndex).TextField1 = clsWMS_Variables._sExtraCharge
            ' the note field holds the Extra Charge line note
            typInvoiceLines.InvoiceSublines(lIndex).TextField2 = .Notes

            typInvoiceLines.InvoiceSublines(lIndex).TextField3 = ._UOMCode
            typInvoiceLines.InvoiceSublines(lIndex).TextField4 = ._ChargeTypeDesc
            typInvoiceLines.InvoiceSublines(lIndex).TextField5 = .ProductGroupID
            typInvoiceLines.InvoiceSublines(lIndex).NumField1 = .LineTotal
            typInvoiceLines.InvoiceSublines(lIndex).NumField2 = .Tax
            typInvoiceLines.InvoiceSublines(lIndex).NumField4 = .UOMID
            typInvoiceLines.InvoiceSublines(lIndex).NumField6 = .ChargeQuantity
            typInvoiceLines.InvoiceSublines(lIndex).NumField7 = .ChargeRate
            typInvoiceLines.InvoiceSublines(lIndex).DocumentLineID = .ID
          End With
        Next
      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typInvoiceLines
  End Function

  Public Shared Function GetInvoiceLines_Detail(ByVal typServiceCharge As cls_WMS_ServiceCharge,
                                                ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceLines()

    ' Makes one pre-invoice line per charge line, each with an empty subline array. If
    ' ServiceChargeLines is Nothing, Exit Try returns the empty array.
    Dim typInvoiceLines(-1) As cls_FMS_PreInvoiceLines

    Try
      ReDim typInvoiceLines(-1)
      If typServiceCharge.ServiceChargeLines Is Nothing Then
        Exit Try
      End If

      ' Get Invoice Lines
      ReDim typInvoiceLines(typServiceCharge.ServiceChargeLines.Length - 1)

      For lIndex As Integer = 0 To typServiceCharge.ServiceChargeLines.Length - 1
        typInvoiceLines(lIndex) = New cls_FMS_PreInvoiceLines
        With typServiceCharge.ServiceChargeLines(lIndex)
          ' Detail lines keep Qty at 0 and carry quantity in NumField4 and rate in NumField5.
          ' Consolidated sublines use NumField6 and NumField7 for these instead.
          typInvoiceLines(lIndex).Qty = 0
          typInvoiceLines(lIndex).Amount = .LineTotal
          typInvoiceLines(lIndex).TextField1 = clsWMS_Variables._sExtraCharge
          typInvoiceLines(lIndex).TextField4 = ._ChargeTypeDesc
          ' Each line carries the parent charge ID in NumField1, the same field that
          ' UpdateServiceChargeFinancialStatus reads in consolidated mode.
          typInvoiceLines(lIndex).NumField1 = typServiceCharge.ID
          typInvoiceLines(lIndex).NumField2 = .Tax
          typInvoiceLines(lIndex).NumField3 = .UOMID
          typInvoiceLines(lIndex).NumField4 = .ChargeQuantity
          typInvoiceLines(lIndex).NumField5 = .ChargeRate

          ReDim typInvoiceLines(lIndex).InvoiceSublines(-1)

        End With
      Next

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typInvoiceLines
  End Function

#End Region

#Region " Invoice Data - ServiceCharge "

  Public Shared Function SetPreInvoice_Consolidated(ByRef typDebtor As cls_Debtor,
                                        ByRef typInvoice As cls_FMS_PreInvoiceHeader,
                                        ByRef dtvDataview As DataView,
                                        ByRef iRowPosition As Integer,
                                        ByVal typConnection As clsConnectionVars) As Boolean

    ' Reads the charge ID from row iRowPosition of the DataView, loads the charge and its lines,
    ' and appends one line to typInvoice. It returns True also when the charge is skipped for its
    ' status, so False means a failed totals check or an exception. typInvoice.InvoiceLines and
    ' _DocumentID must already be arrays, because their Length is read.
    Dim typServiceCharge As cls_WMS_ServiceCharge
    Dim lID As Long
    Try
      ' Get ID of ServiceCharge
      lID = dtvDataview(iRowPosition)("ID")

      ' Get ServiceCharge Data Class
      typServiceCharge = clsServiceCharge.GetWMS_ServiceCharge(" WHERE [ID] = " & lID, typConnection, False)
      clsServiceChargeLine.GetLines(typServiceCharge, True, typConnection)

      ' Only deal with ServiceCharges that are at the status of ReadyForInvoice
      If typServiceCharge.StatusID <> clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice Then
        Return True
      End If

      If Not ValidateTotals(typServiceCharge, typConnection) Then
        Return False
      End If

      ' Resize line array to add new line
      With typInvoice
        ' Growing to the current Length adds one slot: an array of 2 elements becomes 3, and the
        ' new line goes at index 2.
        ReDim Preserve .InvoiceLines(.InvoiceLines.Length)

        .InvoiceLines(.InvoiceLines.Length - 1) = GetInvoiceLines_Consolidated(typServiceCharge, typConnection)

        ' _DocumentID grows in step with InvoiceLines, so index i of each refers to the same
        ' service charge.
        ReDim Preserve ._DocumentID(._DocumentID.Length)
        ._DocumentID(._DocumentID.Length - 1) = lID

        .TotalAmount += .InvoiceLines(.InvoiceLines.Length - 1).Amount
        .SubTotal += .InvoiceLines(.InvoiceLines.Length - 1).NumField2
        .TotalTax += .InvoiceLines(.InvoiceLines.Length - 1).NumField3
        .TotalExtras += .InvoiceLines(.InvoiceLines.Length - 1).NumField4

      End With

      Return True

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return False

  End Function

  Private Shared Function ValidateTotals(typServiceCharge As cls_WMS_ServiceCharge, typConnection As clsConnectionVars) As Boolean
    ' Sums LineTotal with exact Decimal comparison against SubTotal. For example, 33.33 three
    ' times gives 99.99, which does not equal 100.00 and so fails. A mismatch shows the
    ' multilingual message with the charge number and returns False. If ServiceChargeLines is
    ' Nothing, For Each throws and the handler returns False.
    Dim dTotal As Decimal

    Try
      ' Sometimes the lines' totals don't add up to the subtotal. This should be
      ' seen as a kind of critical error and preinvoices should not be created for these
      For Each typelem As cls_WMS_ServiceChargeLine In typServiceCharge.ServiceChargeLines
        dTotal += typelem.LineTotal
      Next
      If dTotal <> typServiceCharge.SubTotal Then
        typConnection.chlHandler.MLMsg_Handler("clsPreInvoice_ServiceCharge_1", MsgBoxStyle.Exclamation, typServiceCharge.ServiceChargeNo)
        Return False
      End If

      Return True

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  Public Shared Sub SetPreInvoice_Detail(
                                        ByVal lInvoiceRunTypeID As Long,
                                        ByVal lInvoiceRecordTypeID As Long,
                                        ByRef typDebtor As cls_Debtor,
                                        ByRef typInvoice As cls_FMS_PreInvoiceHeader,
                                        ByRef dtvDataview As DataView,
                                        ByRef iRowPosition As Integer,
                                        ByVal typConnection As clsConnectionVars)

    ' Replaces the ByRef typInvoice with a new header for this one charge and runs no totals
    ' check. If the charge is not ReadyForInvoice, typInvoice is left as it was.
    Dim typServiceCharge As cls_WMS_ServiceCharge
    Dim lID As Long

    Try
      ' Get ID of ServiceCharge
      lID = dtvDataview(iRowPosition)("ID")

      ' Get ServiceCharge Data Class
      typServiceCharge = clsServiceCharge.GetWMS_ServiceCharge(" WHERE [ID] = " & lID, typConnection, False)
      clsServiceChargeLine.GetLines(typServiceCharge, True, typConnection)
      ' Needed before GetInvoiceHeader_Detail, which copies the customer's code, name, contact and
      ' address from the charge.
      clsServiceCharge.PopulateCustomer(typServiceCharge, typConnection)
      ' ServiceCharges not ready don't get selected for invoice
      If typServiceCharge.StatusID <> clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice Then Exit Sub

      ' the user can decide to only invoce ServiceCharges at a later stage, therefore the lines totals might not balance to the subtotal or the taxes have not been set for the lines when not consolidated

      ' Poopulat premInvoice Header information
      typInvoice = GetInvoiceHeader_Detail(lInvoiceRunTypeID,
                                     lInvoiceRecordTypeID,
                                     typServiceCharge,
                                     typConnection)
      With typInvoice
        ' Detail Lines
        .InvoiceLines = GetInvoiceLines_Detail(typServiceCharge, typConnection)

        ' Populate DocumentID
        ReDim Preserve ._DocumentID(._DocumentID.Length)
        ._DocumentID(._DocumentID.Length - 1) = lID

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

#End Region

#Region " Get / Update Invoice Detail "

  Public Shared Function GetPreInvoiceDetail(ByVal lPreInvoiceID As Long,
                                             ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceHeader

    ' The empty header is replaced by the loaded one. If loading the lines throws, the header read
    ' so far is still returned.
    Dim typInvoice As New cls_FMS_PreInvoiceHeader
    ReDim typInvoice.InvoiceLines(-1)

    Try
      ' Get Invoice Information
      typInvoice = clsPreInvoiceHeader.GetFMS_PreInvoiceHeader(lPreInvoiceID,
                                                               typConnection)
      typInvoice.InvoiceLines = clsPreInvoiceLines.GetPreInvoiceLines(lPreInvoiceID,
                                                                      typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typInvoice

  End Function

  Public Shared Function UpdateServiceChargeFinancialStatus(ByVal typInvoice As cls_FMS_PreInvoiceHeader,
                                                            ByVal typConnection As clsConnectionVars,
                                                            Optional ByVal iRow As Integer = -1) As Boolean

    ' Not consolidated: issues one ExecTransaction per _DocumentID entry and stops at the first
    ' failure, so calls already made for earlier IDs are not undone here. An empty array returns
    ' False. Consolidated: updates only the charge in InvoiceLines(iRow).NumField1, and the
    ' default iRow of -1 updates nothing and returns False.
    Dim bResult As Boolean = False

    Try
      ' Call to Update the ServiceCharge
      Dim sSQL As String = ""

      If typInvoice.ConsolidateInv = YesNoType.No Then
        For lIndex As Integer = 0 To typInvoice._DocumentID.Length - 1
          sSQL = clsServiceCharge.GetSQL_Update_ServiceChargeFinStatus(typInvoice._DocumentID(lIndex),
                                                                       clsWMS_Variables._lServChargeFinStatusID_PreInvoice,
                                                                       clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice,
                                                                       typConnection)
          bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
          If Not bResult Then
            Exit For
          End If
        Next

      Else
        If iRow > -1 Then
          sSQL = clsServiceCharge.GetSQL_Update_ServiceChargeFinStatus(typInvoice.InvoiceLines(iRow).NumField1,
                                                                       clsWMS_Variables._lServChargeFinStatusID_PreInvoice,
                                                                       clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice,
                                                                       typConnection)
          bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
        End If
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bResult

  End Function

#End Region

End Class
