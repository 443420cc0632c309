' Maps rows of the TMS_CNPreDelivery table to cls_TMS_CNPreDelivery objects, builds the SQL text
' to select, insert, update and delete them, and sends pre-delivery confirmation requests by email
' or SMS. In the main flow, the list overload of EmailConfirmationRequest builds a header with one
' line per consignment and refuses consignments already confirmed for a coming booking date. It
' then opens a transaction, inserts the header and lines through InsertTMS_CNPreDelivery with
' bWithinTxn True, sends the email through the object overload, and commits only if every step
' returned True. The transaction lives on the shared typConnection.dbcConnector, so whichever
' method begins it must also commit or roll it back. Errors are reported through
' chlHandler.Err_Handler instead of being thrown, so callers see a default object, an empty string
' or False.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection

''' <summary>
''' Summary description for clsCNPreDelivery
'''</summary>
Public Class clsCNPreDelivery

#Region "DB Table Attributes"
    'TMS_CNPreDelivery
    'ID                                         [bigint]
    'DateCreated                                [datetime]
    'CreatedByID                                [bigint]
    'LastUpdated                                [datetime]
    'UpdatedByID                                [bigint]
    'BookedWith                                 [nvarchar](100)
    'ConfirmationResultID                       [bigint]
    'BookinDate                                 [datetime]
    'SenderReceiverID                           [bigint]
#End Region

#Region "TMS_CNPreDelivery Functions"

    ''' <summary>
    ''' Copies row iRow (the first row by default) of the dataset's first table into a new object.
    ''' An empty dataset returns the object with its default values. A connector error or an
    ''' exception is reported and the object is still returned, possibly only partly filled. The
    ''' three date columns keep their defaults when they are NULL.
    ''' </summary>
    Public Shared Function Populate_TMS_CNPreDelivery(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_CNPreDelivery
        Dim typTMS_CNPreDelivery As New cls_TMS_CNPreDelivery

        Try
            ' DatasetIsEmpty gives a three-way result, so a failed query (Error) is handled apart
            ' from a query that simply returned no rows (True).
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'Do Nothing
                Case TrueFalseErrorType.False
                    ''//Get the selected row
                    With dtsDataset.Tables(0).Rows(iRow)
                        typTMS_CNPreDelivery.ID = .Item("ID")
                        If IsDBNull(.Item("DateCreated")) = False Then
                            typTMS_CNPreDelivery.DateCreated = .Item("DateCreated")
                        End If
                        typTMS_CNPreDelivery.CreatedByID = .Item("CreatedByID")
                        If IsDBNull(.Item("LastUpdated")) = False Then
                            typTMS_CNPreDelivery.LastUpdated = .Item("LastUpdated")
                        End If
                        typTMS_CNPreDelivery.UpdatedByID = .Item("UpdatedByID")
                        ' ToString turns a NULL BookedWith into an empty string instead of failing
                        ' the assignment.
                        typTMS_CNPreDelivery.BookedWith = .Item("BookedWith").ToString
                        typTMS_CNPreDelivery.ConfirmationResultID = .Item("ConfirmationResultID")
                        If IsDBNull(.Item("BookinDate")) = False Then
                            typTMS_CNPreDelivery.BookinDate = .Item("BookinDate")
                        End If
                        typTMS_CNPreDelivery.SenderReceiverID = .Item("SenderReceiverID")
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        Finally
            'Do Nothing
        End Try
        Return typTMS_CNPreDelivery
    End Function

    ''' <summary>
    ''' Runs the UPDATE in a transaction that this method begins itself, so it must not be called
    ''' inside a caller's open transaction. The result is True only when both ExecTransaction and
    ''' CommitTransaction return True. Any False rolls back and reports the error stored on the
    ''' connector. The object's ID picks the row to change.
    ''' </summary>
    Public Shared Function UpdateTMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False
        Dim sSQL As String = ""

        Try
            ''//Start Transaction
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_CNPreDelivery(typTMS_CNPreDelivery, typConnection)

            ''//Execute
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            ''//Commit if successful
            If bSuccessful = True Then
                ' The commit result overwrites the execute result, so a failed commit also reaches
                ' the rollback branch below.
                bSuccessful = typConnection.dbcConnector.CommitTransaction
            End If

            If bSuccessful = False Then
                ''//Error so Rollback
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        Finally
            'Do Nothing
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Inserts the header and then its lines. When bWithinTxn is True the caller owns the
    ''' transaction: this method neither begins, commits nor rolls back, and only returns success so
    ''' the caller can decide. If some lines reference consignments that are already confirmed, the
    ''' user is asked first, and answering No returns False before any transaction is started.
    ''' </summary>
    Public Shared Function InsertTMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bSuccessful As Boolean = False
        Dim sSQL As String = ""

        Try

            Dim strConsignmentsAffected As New List(Of String)
            ' AndAlso shows the Yes/No prompt only when conflicts were found. The message gets the
            ' joined list of up to ten consignment numbers, followed by "..." when there are more.
            If AreConsignmentsAlreadyConfirmed(typConnection, typTMS_CNPreDelivery, strConsignmentsAffected) _
            AndAlso typConnection.chlHandler.MLMsg_Handler("clsCNPreDelivery_1", MsgBoxStyle.Question + MsgBoxStyle.YesNo,
                            {String.Join(vbNewLine, strConsignmentsAffected)}) = MsgBoxResult.No Then Return False

            If bWithinTxn = False Then
                ''//Start Transaction
                typConnection.dbcConnector.BeginTransaction()
            End If

            sSQL = GetSQL_Insert_TMS_CNPreDelivery(typTMS_CNPreDelivery, typConnection)

            ''//Execute
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccessful Then
                ' Identity is read right after the header INSERT and stored on the object before
                ' InsertPreDeliveryLines receives it, so the lines are inserted with the new
                ' header's ID available.
                typTMS_CNPreDelivery.ID = typConnection.dbcConnector.Identity
                bSuccessful = clsCNPreDeliveryLine.InsertPreDeliveryLines(typTMS_CNPreDelivery, typConnection)
            End If

            If bWithinTxn = False Then
                ''//Commit if successful
                If bSuccessful = True Then
                    bSuccessful = typConnection.dbcConnector.CommitTransaction
                End If

                If bSuccessful = False Then
                    ''//Error so Rollback
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    ' Clearing the stored exception after reporting it keeps the same error from
                    ' being reported again later through this shared connector.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If

        Catch ex As Exception
            ' Rolls back only when this method began the transaction. Inside a caller's
            ' transaction it just reports the error and leaves the rollback to the caller.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        Finally
            'Do Nothing
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' DateCreated and LastUpdated come from the server's GetDate(), and both user columns come
    ''' from chlHandler.UserID. Text and dates pass through Str2SQL and Date2SQL, while the numeric
    ''' IDs are appended as they are. For example, ConfirmationResultID 5 and SenderReceiverID 12
    ''' make the VALUES list end ", 5, 12 )". ID is left out because the table assigns it and the
    ''' insert reads it back through Identity. An exception returns "".
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_CNPreDelivery
                sSQL = " INSERT INTO [TMS_CNPreDelivery] "
                sSQL &= " ( "
                sSQL &= "  [DateCreated] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= ", [BookedWith] "
                sSQL &= ", [ConfirmationResultID] "
                sSQL &= ", [BookinDate] "
                sSQL &= ", [SenderReceiverID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  GetDate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BookedWith)
                sSQL &= ", " & .ConfirmationResultID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BookinDate)
                sSQL &= ", " & .SenderReceiverID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            sSQL = ""
        Finally
            'Do Nothing
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Leaves DateCreated and CreatedByID unchanged and stamps LastUpdated and UpdatedByID with the
    ''' server time and current user. For ID 42 the statement ends " WHERE  [ID]  = 42". An
    ''' exception returns "".
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_CNPreDelivery
                sSQL = " UPDATE [TMS_CNPreDelivery] "
                sSQL &= " SET "
                sSQL &= "  [LastUpdated] = getdate() "
                sSQL &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [BookedWith] = " & typConnection.dbcConnector.Str2SQL(.BookedWith)
                sSQL &= ", [ConfirmationResultID] = " & .ConfirmationResultID
                sSQL &= ", [BookinDate] = " & typConnection.dbcConnector.Date2SQL(.BookinDate)
                sSQL &= ", [SenderReceiverID] = " & .SenderReceiverID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            sSQL = ""
        Finally
            'Do Nothing
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the statement; nothing here runs it. For ID 42 it gives " DELETE
    ''' [TMS_CNPreDelivery]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [TMS_CNPreDelivery] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_CNPreDelivery.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            sSQL = ""
        Finally
            'Do Nothing
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must carry its own leading
    ''' space and keyword, as in " WHERE [ID] = 7". An empty condition selects every row of the
    ''' table.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNPreDelivery(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UpdatedByID] "
            sSQL &= ", [BookedWith] "
            sSQL &= ", [ConfirmationResultID] "
            sSQL &= ", [BookinDate] "
            sSQL &= ", [SenderReceiverID] "
            sSQL &= " FROM [TMS_CNPreDelivery] "
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            sSQL = ""
        Finally
            'Do Nothing
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the WHERE clause from the ID and hands it to the search overload. An ID with no
    ''' matching row gives an object with default values, because Populate leaves it untouched for
    ''' an empty dataset.
    ''' </summary>
    Public Shared Function GetTMS_CNPreDelivery(ByVal lTMS_CNPreDeliveryID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNPreDelivery
        Dim typTMS_CNPreDelivery As New cls_TMS_CNPreDelivery

        Try
            typTMS_CNPreDelivery = GetTMS_CNPreDelivery(" WHERE [ID] = " & lTMS_CNPreDeliveryID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        Finally
            'Do Nothing
        End Try
        Return typTMS_CNPreDelivery
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped. A clause that matches several rows returns
    ''' whichever row the database lists first, since no ORDER BY is added.
    ''' </summary>
    Public Shared Function GetTMS_CNPreDelivery(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNPreDelivery
        Dim typTMS_CNPreDelivery As New cls_TMS_CNPreDelivery
        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_TMS_CNPreDelivery(typConnection, sSearchClause)

            ''//Get dataset
            typTMS_CNPreDelivery = Populate_TMS_CNPreDelivery(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        Finally
            'Do Nothing
        End Try
        Return typTMS_CNPreDelivery
    End Function

    ''' <summary>
    ''' Joins the lines' ConsignmentIDs into a comma list (lines for 101, 102 and 105 give
    ''' "101,102,105"). It then asks for those consignments that have PreDeliveryCompleted = 1 and a
    ''' booking date after today's start. Matching consignment numbers go into the caller's list,
    ''' ten at most followed by "...", so 14 matches give 11 entries. Returns True only when at
    ''' least one row matches; no lines, an empty result or an error all give False.
    ''' </summary>
    Private Shared Function AreConsignmentsAlreadyConfirmed(ByVal typConnection As clsConnectionVars,
                                                    ByVal typCNPreDelivery As cls_TMS_CNPreDelivery,
                                                    ByVal lstConsignmentsAffected As List(Of String)) As Object
        Dim bFound_ConsignmentAlreadyConfirmed As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sConsignmentIDs As String = ""
            If lstConsignmentsAffected Is Nothing Then lstConsignmentsAffected = New List(Of String)
            For Each typCNPreDeliveryLine As cls_TMS_CNPreDeliveryLine In typCNPreDelivery.CNPreDeliveryLines
                If sConsignmentIDs <> "" Then sConsignmentIDs &= ","
                sConsignmentIDs &= typCNPreDeliveryLine.ConsignmentID
            Next
            ' With no lines there are no IDs, and the IN () clause below would be invalid SQL, so
            ' the method returns False without querying.
            If sConsignmentIDs = "" Then Return bFound_ConsignmentAlreadyConfirmed

            sSQL = "SELECT Consignment_Number FROM TMS_Consignment "
            ' CAST(GetDate() AS Date) drops the time part, so the booking date is compared with
            ' midnight at the start of the current server day.
            sSQL &= "WHERE PreDeliveryCompleted = 1 AND PreDeliveryBookinDate > CAST(GetDate() AS Date) "
            sSQL &= "AND ID IN (" & sConsignmentIDs & ")"
            Dim dtsConsignmentsConfirmed As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConsignmentsConfirmed)
                Case TrueFalseErrorType.True
                    'Pass
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each row As DataRow In dtsConsignmentsConfirmed.Tables(0).Rows
                        ' The count is checked before each add: rows one to ten are added, the
                        ' eleventh row adds "..." instead, and the loop stops.
                        If lstConsignmentsAffected.Count = 10 Then
                            lstConsignmentsAffected.Add("...")
                            Exit For
                        Else
                            lstConsignmentsAffected.Add(row("Consignment_Number"))
                        End If
                    Next
                    bFound_ConsignmentAlreadyConfirmed = True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bFound_ConsignmentAlreadyConfirmed
    End Function

    ''' <summary>
    ''' Creates and emails a pre-delivery request for the given consignments of one sender/receiver.
    ''' A zero lSenderReceiverID or a missing default email address ends early with False, before
    ''' any record is written. bInfoMessagesOnly only chooses between the Information and
    ''' Exclamation icons for the user messages.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(ByVal typConnection As clsConnectionVars, ByVal lstConsignmentID As List(Of Long), ByVal lSenderReceiverID As Long,
                                                    ByVal bInfoMessagesOnly As Boolean) As Boolean
        Dim bWithinTransaction As Boolean = False

        Try
            If lSenderReceiverID = 0 Then Exit Function
            Dim typCNPreDelivery As New cls_TMS_CNPreDelivery
            Dim typCNPreDelivery_Line As cls_TMS_CNPreDeliveryLine
            Dim typSender_Receiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderReceiverID, typConnection)
            Dim lstEmails As New List(Of cls_Email)
            Dim eMLMsgType As MsgBoxStyle = MsgBoxStyle.Information
            Dim strConsignmentsAffected As New List(Of String)
            If bInfoMessagesOnly = False Then eMLMsgType = MsgBoxStyle.Exclamation
            lstEmails = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, lSenderReceiverID, typConnection)
            If lstEmails Is Nothing OrElse lstEmails.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", eMLMsgType, {typSender_Receiver.Name})
                Exit Function
            End If

            ' The confirmation result comes from a parameter lookup. BookedWith and BookinDate
            ' keep the defaults of a new object.
            typCNPreDelivery.ConfirmationResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 10, ManageParameters.ReturnTypes.NumField1, False)
            typCNPreDelivery.SenderReceiverID = lSenderReceiverID
            typCNPreDelivery.CNPreDeliveryLines = New List(Of cls_TMS_CNPreDeliveryLine)
            For Each lValue As Long In lstConsignmentID
                typCNPreDelivery_Line = New cls_TMS_CNPreDeliveryLine
                typCNPreDelivery_Line.ConsignmentID = lValue
                typCNPreDelivery.CNPreDeliveryLines.Add(typCNPreDelivery_Line)
            Next

            ' Unlike the Yes/No prompt in InsertTMS_CNPreDelivery, a conflict here is a hard stop.
            ' Once this check passes, the same check inside the insert normally finds no rows, so
            ' the user isn't asked twice.
            If AreConsignmentsAlreadyConfirmed(typConnection, typCNPreDelivery, strConsignmentsAffected) Then
                typConnection.chlHandler.MLMsg_Handler("clsCNPreDelivery_2", MsgBoxStyle.Exclamation, {String.Join(vbNewLine, strConsignmentsAffected)})
                Return False
            End If

            ''//Start Transaction
            bWithinTransaction = typConnection.dbcConnector.BeginTransaction()

            ''//Insert entry into TMS_CNPreDelivery Table
            If bWithinTransaction = True Then
                ' Passing True makes the insert leave commit and rollback to this method, so the
                ' header and lines are rolled back here if the email step returns False.
                bWithinTransaction = clsCNPreDelivery.InsertTMS_CNPreDelivery(typCNPreDelivery, typConnection, True)
            End If

            If bWithinTransaction = True Then
                ''// And send the PreDelivery Emails.
                bWithinTransaction = EmailConfirmationRequest(typConnection, typCNPreDelivery, bInfoMessagesOnly)
            End If

            ''//Commit if successful
            If bWithinTransaction = True Then
                bWithinTransaction = typConnection.dbcConnector.CommitTransaction
            End If

            ' Reached on a failed begin, insert, email or commit. The database work in the
            ' transaction is undone and the connector's stored error is reported.
            If bWithinTransaction = False Then
                ''//Error so Rollback
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bWithinTransaction
    End Function

    ''' <summary>
    ''' Sends the email for an already saved pre-delivery. An ID of 0 returns False without doing
    ''' anything. It first checks that a ConsignPreDelivery email template exists and that the
    ''' sender/receiver has default email addresses, and it shows the user a message and returns
    ''' False when either is missing. The sending itself goes to clsEmailLog.ConsignPreDelivery,
    ''' which is built on the same typConnection and disposed by the Using block.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(ByVal typConnection As clsConnectionVars, ByVal typPreDelivery As cls_TMS_CNPreDelivery,
                                                    ByVal bInfoMessagesOnly As Boolean) As Boolean
        Dim bun_EmailSuccess As Boolean = False
        Try
            If typPreDelivery.ID = 0 Then Exit Function
            Dim eMLMsgType As MsgBoxStyle = MsgBoxStyle.Information
            Dim lstEmailDefaults As List(Of cls_Email)
            If bInfoMessagesOnly = False Then eMLMsgType = MsgBoxStyle.Exclamation

            If clsEmailDocumentTemplate.IsExist_EmailTemplate(EnumEmailAndExportType.ConsignPreDelivery, typConnection) = False Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_19", eMLMsgType)
                Exit Function
            End If

            lstEmailDefaults = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, typPreDelivery.SenderReceiverID, typConnection)
            If lstEmailDefaults Is Nothing OrElse lstEmailDefaults.Count = 0 Then
                Dim typSender_Receiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typPreDelivery.SenderReceiverID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", eMLMsgType, {typSender_Receiver.Name})
                Exit Function
            End If

            Using clsLog As clsEmailLog.ConsignPreDelivery = New clsEmailLog.ConsignPreDelivery(typConnection)
                bun_EmailSuccess = clsLog.EmailPConsignPreDelivery(typPreDelivery, True)
            End Using

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bun_EmailSuccess
    End Function

    ''' <summary>
    ''' Sends an SMS for an already saved pre-delivery and follows the same pattern as the email
    ''' overload: an ID of 0, a missing template or no matching telephone returns False after a user
    ''' message. This method opens no transaction of its own.
    ''' </summary>
    Public Shared Function SMSConfirmationRequest(ByVal typConnection As clsConnectionVars, ByVal typPreDelivery As cls_TMS_CNPreDelivery,
                                                  ByVal bInfoMessagesOnly As Boolean) As Boolean
        Dim bun_SMSSuccess As Boolean = False
        Try
            If typPreDelivery.ID = 0 Then Exit Function
            Dim eMLMsgType As MsgBoxStyle = MsgBoxStyle.Information
            Dim lstSNRTelephones As List(Of cls_Telephone)
            Dim typPredeliverySMSTmplt As cls_SMSTemplate
            If bInfoMessagesOnly = False Then eMLMsgType = MsgBoxStyle.Exclamation
            Dim lTemplate_ID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 34, ManageParameters.ReturnTypes.NumField1, False)
            ' The template is found by its TemplateForID, which comes from a parameter lookup.
            ' GetSMSTemplate is expected to return an object with ID 0 when no template matches,
            ' and that case is handled next.
            typPredeliverySMSTmplt = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lTemplate_ID, typConnection)

            If typPredeliverySMSTmplt.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_52", eMLMsgType)
                Exit Function
            End If

            ' Only telephones of the type the template names in ReceiverTelephoneTypeID count, so
            ' a sender/receiver with numbers of other types still gets the "EmailTemplate_53"
            ' message.
            lstSNRTelephones = clsTelephone.GetTelephoneByType(typConnection, ReferenceType.SENDERRECEIVER, typPreDelivery.SenderReceiverID,
                                                            typPredeliverySMSTmplt.ReceiverTelephoneTypeID)

            If lstSNRTelephones Is Nothing OrElse lstSNRTelephones.Count = 0 Then
                Dim typSender_Receiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typPreDelivery.SenderReceiverID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_53", eMLMsgType, {typSender_Receiver.Name})
                Exit Function
            End If

            ' The SMS is recorded against the ConsignPreDelivery type and this pre-delivery's ID,
            ' and the result of CreateSMSLog becomes the method's result.
            bun_SMSSuccess = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.ConsignPreDelivery, typPreDelivery.ID, typConnection, 0, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return bun_SMSSuccess
    End Function

#End Region

End Class
