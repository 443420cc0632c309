' Sends the consignment-changed email for a consignment and reports the outcome to the user
' through the connection's message handler. ConsignmentEmail first loads the web user's receiver
' addresses with GetReceiverEmail. It then checks the consignment ID, the contact count and the
' web user's HidePricing flag before handing the send to clsEmailLog.Consignment. Exceptions in
' both methods are caught and passed to Err_Handler, so callers get a Boolean or a list.
Imports DBConnector

Public Class clsConsignmentEmail

    ''' <summary>
    ''' Returns False when the consignment ID is below 1, when no receiver address exists, or on an
    ''' exception. It returns True without sending anything when HidePricing is anything but No. It
    ''' also returns True after the send attempt, even when EmailConsignment reported failure.
    ''' </summary>
    Public Shared Function ConsignmentEmail(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bEmail As Boolean = False
        Try

            Dim lstContact As List(Of cls_Email) = GetReceiverEmail(ReferenceType.WEBUSER, typConsignment.WebUserID, typConnection)

            With typConsignment

                If .ID < 1 Then Exit Try

                Dim typWebUser As cls_WebUser = clsWebUser.GetWebUser(.WebUserID, typConnection)

                If lstContact.Count < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_16", MsgBoxStyle.OkOnly, {typWebUser.DisplayName})
                    Exit Try
                End If

                If typWebUser.HidePricing <> YesNoType.No Then
                    bEmail = True
                    Exit Try
                End If

                ' On success the message names the address when there is exactly one contact and
                ' is generic otherwise; when EmailConsignment returns False no message is shown.
                Using emlSend As New clsEmailLog.Consignment(typConnection)
                    If emlSend.EmailConsignment(typConsignment.ID, clsEmail_Consignment.EnumConsignmentEmailType.ForWebUser_ConnoteChanged, typConsignment.Consignment_Number) Then
                        If lstContact.Count = 1 Then
                            typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_8", MsgBoxStyle.OkOnly, {lstContact(0).EmailAddress})
                        Else
                            typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_6", MsgBoxStyle.OkOnly)
                        End If
                    End If
                End Using
            End With

            bEmail = True

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bEmail

    End Function

    ''' <summary>
    ''' The list is created up front and never replaced, so callers always get a list. It is empty
    ''' when the dataset is empty or the database reports an error, and it holds the rows added so
    ''' far if Populate_Email throws partway.
    ''' </summary>
    Public Shared Function GetReceiverEmail(ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lReceiverEmailTypeID As Long = 0) As List(Of cls_Email)
        Dim lstEmail As New List(Of cls_Email)

        Try

            Dim dstTemp As DataSet
            dstTemp = clsEmail.GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, lReceiverEmailTypeID)

            With typConnection.chlHandler.DatabaseObject
                Select Case .DatasetIsEmpty(dstTemp)
                    Case TrueFalseErrorType.True
                        'Continue
                    Case TrueFalseErrorType.False
                        For Ndx As Integer = 0 To dstTemp.Tables(0).Rows.Count - 1
                            lstEmail.Add(clsEmail.Populate_Email(typConnection, dstTemp, Ndx))
                        Next

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException(), MsgBoxStyle.Critical)
                End Select
            End With
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return lstEmail

    End Function

End Class
