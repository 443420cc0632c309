' Builds queued consignment e-mails and later renders their PDF attachments, choosing template,
' recipients and document by the consignment e-mail type kept in the log line's NumField1.
' CreateEmail loads the consignment and debtor, picks and validates a template and gathers
' recipients. It then passes them to GetEmailLogLines, which fills the same line object, attaches
' one address per recipient and returns it for saving. GetFilename's result is stored in
' TextField3, and GetMailAttachment later reads TextField3 and NumField1 back to print the PDF.
' Caught exceptions go to the connection's handler, and the methods then return False, an empty
' string or an empty list.
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

Public Class clsEmail_Consignment
  Implements IDisposable

  ''' <summary>
  ''' Values stored in a log line's NumField1. ForWebUser and ForWebUser_Quote share one template
  ''' but print different documents. ForWebUser_ConnoteChanged has its own template but prints the
  ''' same quote document as ForWebUser_Quote.
  ''' </summary>
  Public Enum EnumConsignmentEmailType
    ForDepot = 1
    ForWebUser = 2
    ForWebUser_Quote = 3
    ForWebUser_ConnoteChanged = 4
    ForDebtor = 5
  End Enum
  ''' <summary>
  ''' Fills the caller's line in place rather than a copy, so the single item returned is the object
  ''' CreateEmail passed in. With no receivers the list is empty. Because the line is added before
  ''' the address loop, a failure midway still returns it with the addresses attached so far.
  ''' </summary>
  Private Shared Function GetEmailLogLines(ByVal typDebtor As cls_Debtor, ByVal typEmailReceivers As List(Of cls_Email), _
                                           ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                           ByVal typEmailLogLine As cls_EmailLogLines,
                                           ByVal typConsignment As cls_TMS_Consignment,
                                           ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)

    Dim lstReturnVal As New List(Of cls_EmailLogLines)
    Dim lngDepotID As Long
    Try
      If typEmailReceivers.Count < 1 Then Exit Try
      Dim strDepotCode As String = ""
      Dim strDepotEmail As String = ""

      ' The depot comes from the sender area only, without the IsDefault fallback CreateEmail uses
      ' for ForDepot, and this lookup feeds the sender and depot code for every e-mail type.
      lngDepotID = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.SenderAreaID, typConnection).DepotID

      ' This is the depot's address of the template's SenderEmailTypeID. An empty result makes the
      ' template's own sender apply below.
      strDepotEmail = clsEmail.GetEmail(ReferenceType.DEPOT, lngDepotID, typEmailTemplate.SenderEmailTypeID, typConnection).EmailAddress
      strDepotCode = clsTMS_Depot.GetTMS_Depot(lngDepotID, typConnection, False).Code
      '---------------------------------------------------------------------------------------------------
      Dim strFileName As String = ""

      ' Computed before the With block so it can be stored in TextField3, where GetMailAttachment
      ' reads it back.
      strFileName = GetFilename(strDepotCode, typDebtor, typConsignment, typEmailTemplate, typConnection)

      With typEmailLogLine

        .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
        .RefNo = typConsignment.Consignment_Number

        .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
        .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)

        ' The depot makes the booking, so its e-mail is the sender when available
        If strDepotEmail <> "" Then
          .Sender = strDepotEmail
        Else
          .Sender = typEmailTemplate.Sender
        End If

        .CC = typEmailTemplate.CCEmail
        .BCC = typEmailTemplate.BCCEmail
        .ReplyTo = typEmailTemplate.ReplyTo

        ' Placeholders are replaced one after another. For example, "Booking <<CONSIGNMENTNO>> for
        ' <<CUSTOMERNO>>" with consignment C100 and debtor 501 becomes "Booking C100 for 501".
        .Subject = typEmailTemplate.Subject
        .Subject = Replace(.Subject, "<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
        .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
        .Subject = Replace(.Subject, "<<CUSTOMERNAME>>", typDebtor.DebtorName)
        .Subject = Replace(.Subject, "<<DEPOTCODE>>", strDepotCode)

        .TextField3 = strFileName
        .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
      End With
      lstReturnVal.Add(typEmailLogLine)

      For Each mailAddress As cls_Email In typEmailReceivers

        ' A blank address is reported through the handler instead of being added.
        If mailAddress.EmailAddress.Trim = "" Then
          Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
               New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_25", {typDebtor.DebtorNo, mailAddress.EmailAddress})), MsgBoxStyle.Critical)
        Else
          ' Add the recipient to the current object, not a new object
          typEmailLogLine.AddNewAddress(mailAddress.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, CType(4, ManageParameters.ReturnTypes), False))

        End If
      Next

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lstReturnVal

  End Function
  ''' <summary>
  ''' Returns True only when the filled line was saved. A consignment or debtor that is not found,
  ''' an unsupported type, a failed validation or an empty receiver list leaves it False, with
  ''' nothing saved.
  ''' </summary>
  Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean

    Dim blnReturnVal As Boolean = False
    Try
      Dim typDebtor As cls_Debtor
      Dim typEmailReceivers As New List(Of cls_Email)
      Dim typEmailLogLine_Lines As New List(Of cls_EmailLogLines)
      Dim typEmailTemplate As New cls_EmailDocumentTemplate
      Dim typConsignment As cls_TMS_Consignment
      Dim enumEmailType As EnumConsignmentEmailType
      typConsignment = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False)

      If typConsignment.ID < 1 Then Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                              New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", {CStr(typConsignment.ID)})), MsgBoxStyle.Critical) : Exit Try

      typDebtor = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, True, False)

      If typDebtor.ID < 1 Then Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                              New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", {CStr(typConsignment.ID)})), MsgBoxStyle.Critical) : Exit Try

      ' NumField1 is a Double converted to the enum, so 5 selects ForDebtor. A value outside 1 to
      ' 5 reaches Case Else and ends with False.
      enumEmailType = typEmailLogLine.NumField1

      ' get email template based on sending party
      Select Case enumEmailType
        Case EnumConsignmentEmailType.ForDepot
          typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_ForDepot, typConsignment.ID, typConnection, False, 0)

        Case EnumConsignmentEmailType.ForWebUser, EnumConsignmentEmailType.ForWebUser_Quote
          typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_ForWebUser, typConsignment.ID, typConnection, False, 0)
        Case EnumConsignmentEmailType.ForWebUser_ConnoteChanged
          typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_ForWebUser_ConnoteChanged, typConsignment.ID, typConnection, False, 0)
        Case EnumConsignmentEmailType.ForDebtor
          typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_ForDebtor, typConsignment.ID, typConnection, False, 0)
        Case Else
          Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                               $"System consignment email type [{enumEmailType.ToString}] is not supported.", MsgBoxStyle.Critical)
          Exit Try
      End Select

      If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try

      Select Case enumEmailType
        Case EnumConsignmentEmailType.ForDepot
          ' If the sender area gives no depot, the area's depot row flagged IsDefault = Yes is
          ' used. If that also gives none, the method stops.
          Dim lngDepotID As Long = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.SenderAreaID, typConnection).DepotID
          If lngDepotID < 1 Then
            lngDepotID = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot($" WHERE PickupDeliveryAreaID = {typConsignment.SenderAreaID} AND IsDefault = {CInt(YesNoType.Yes)}", typConnection).DepotID
            If lngDepotID < 1 Then Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                                New Exception($"Depot associated with Sender/Receiver Area cannot be found. Consignment No. [{typConsignment.Consignment_Number}] SenderAreaID = {typConsignment.SenderAreaID}"), MsgBoxStyle.Critical) : Exit Try
          End If
          typEmailReceivers = clsEmail.GetEmails(ReferenceType.DEPOT, lngDepotID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
          Dim strRefType As String = ReferenceType.DEPOT.ToString
        Case EnumConsignmentEmailType.ForWebUser, EnumConsignmentEmailType.ForWebUser_Quote, EnumConsignmentEmailType.ForWebUser_ConnoteChanged
          ' Web-user types take the web user's addresses with 0 as the type argument, ignoring the
          ' template's receiver type.
          typEmailReceivers = clsEmail.GetEmails(ReferenceType.WEBUSER, typConsignment.WebUserID, typConnection, 0)
          Dim strRefType As String = ReferenceType.WEBUSER.ToString
          Dim strRefId As Long = typConsignment.WebUserID
        Case EnumConsignmentEmailType.ForDebtor
          ' The debtor's receivers for this template are used first. The default address is tried
          ' only when that list is empty, and it is dropped if blank, so the list can still end up
          ' empty and stop at the next check.
          typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(typConsignment.DebtorID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
          If typEmailReceivers.Count = 0 Then
            typEmailReceivers.Add(clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, typConsignment.DebtorID, typConnection))
            If typEmailReceivers(0).EmailAddress = "" Then typEmailReceivers.RemoveAt(0)
          End If
      End Select

      If typEmailReceivers.Count < 1 Then Exit Try

      typEmailLogLine_Lines = GetEmailLogLines(typDebtor, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConsignment, typConnection)
      blnReturnVal = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLine_Lines, typConnection)
    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnReturnVal
  End Function

  ''' <summary>
  ''' Built only from the template's Filename. A blank one is reported and gives "", so TextField3
  ''' is stored empty. For example, "&lt;&lt;DEPOTCODE&gt;&gt;_&lt;&lt;CONSIGNMENTNO&gt;&gt;" with
  ''' depot D01 and consignment C100 gives "D01_C100.pdf". &lt;&lt;CUSTOMERNAME&gt;&gt; is replaced
  ''' in the subject but not here.
  ''' </summary>
  Public Shared Function GetFilename(ByVal sDepotCode As String, ByVal typDebtor As cls_Debtor,
                                     ByVal typConsignment As cls_TMS_Consignment, ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                     ByVal typConnection As clsConnectionVars) As String
    Dim strReturnVal As String = ""

    Try

      Dim strFileName As String = typEmailTemplate.Filename.Trim
      If strFileName = "" Then
        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, $"System failed to get default filename for template [{typEmailTemplate.TemplateName}].",
                                                MsgBoxStyle.Critical)
        Exit Try
      End If

      If strFileName <> "" Then
        strFileName = Replace(strFileName, "<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
        strFileName = Replace(strFileName, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
        strFileName = Replace(strFileName, "<<DEPOTCODE>>", sDepotCode)
        strFileName &= ".pdf"
        strReturnVal = strFileName
      End If

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return strReturnVal
  End Function

  ''' <summary>
  ''' Prints the type's document to sOutputFolder &amp; TextField3 and wraps that file as one
  ''' attachment. The two are joined by plain concatenation, so the folder must end with a
  ''' separator, as in "C:\out\" plus "D01_C100.pdf". An unmatched type, a False print result or an
  ''' exception yields an empty list. The returned attachments are IDisposable and belong to the
  ''' caller.
  ''' </summary>
  Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
    Dim lstReturnVal As New List(Of System.Net.Mail.Attachment)
    Try

      Dim blnResult As Boolean = False
      Dim sDocumentFileName As String = ""

      With typEmailLogLines
        sDocumentFileName = .TextField3
        Select Case CType(.NumField1, EnumConsignmentEmailType)
          Case EnumConsignmentEmailType.ForDepot
            blnResult = clsConsignmentPrint.PrintOnline_Pickup_RequestToPDF(.RefID, sOutputFolder, sDocumentFileName, typConnection)
          Case EnumConsignmentEmailType.ForWebUser
            blnResult = clsConsignmentPrintWeb.PrintConsignmentToPDF(.RefID, sOutputFolder, sDocumentFileName, typConnection)
          Case EnumConsignmentEmailType.ForWebUser_Quote, EnumConsignmentEmailType.ForWebUser_ConnoteChanged
            blnResult = clsConsignmentPrintWeb.PrintWebQuoteToPDF(.RefID, sOutputFolder, sDocumentFileName, typConnection)
          Case EnumConsignmentEmailType.ForDebtor
            Dim typICSReport As clsICSForms = Nothing
            typICSReport = New clsICSForms(typConnection, enumICSFormsReportItem.Consignment)
            ' The Finally disposes the report even when Print throws. The exception then reaches
            ' the outer Catch and the list stays empty.
            Try
            typICSReport.Criteria.Item("ConsignmentID") = .RefID
            typICSReport.SetLegacyArguments(.RefID)
            typICSReport.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
            typICSReport.ReportFilename = sOutputFolder & sDocumentFileName
            typICSReport.Print()
            Finally
            typICSReport.Dispose()
            End Try
            ' This route has no result value, so finishing Print without an exception counts as
            ' success.
            blnResult = True
        End Select
      End With

      If blnResult = True Then
        ' The file is opened by path, so a file that is not there throws and ends in an empty
        ' list.
        lstReturnVal.Add(New System.Net.Mail.Attachment(sOutputFolder & sDocumentFileName))
      End If

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstReturnVal
  End Function

#Region "IDisposable Support"
  Private disposedValue As Boolean = False

  ''' <summary>
  ''' Only records that Dispose ran. The only instance field is this flag, and the working methods
  ''' are all Shared.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
