' Builds one batch of SQL text that saves a debtor's delivery charge account rows to the
' DeliveryChargeAccount table. The public save method sorts each record by its ID and IsDeleted
' flag. It asks one of three private builders for an INSERT, UPDATE or DELETE statement and
' appends them in that order. Nothing is executed here; the caller receives the text. Each builder
' stamps audit columns with the connection's current user and the current time formatted by its
' connector, and any exception goes to the connection's error handler, after which the function
' returns Nothing.
Imports System.Text
Public Class clsDeliveryChargeAccount

    ''' <summary>
    ''' A record is inserted when ID is 0, updated when ID is positive, and deleted only when
    ''' IsDeleted is 1 and ID is positive. A record with ID 0 and IsDeleted 1 yields no statement,
    ''' as does any IsDeleted value other than 0 or 1. An empty list returns an empty string.
    ''' </summary>
    Public Shared Function SaveDebtorDeliveryChargeAccountDetails(ByVal typDeliveryChargeAccounts As List(Of DBStructure.cls_DeliveryChargeAccount), ByVal typConnection As clsConnectionVars) As String
        Try

            Dim strSQL As New StringBuilder
            ' Inserts come first, then updates, then deletes, following the order of the three
            ' loops.
            For Each adent As cls_DeliveryChargeAccount In typDeliveryChargeAccounts.Where(Function(f) f.IsDeleted = 0 And f.ID = 0)
                strSQL.AppendFormat(GetSQL_Insert_DeliveryChargeAccount(adent, typConnection))
            Next

            For Each adent As cls_DeliveryChargeAccount In typDeliveryChargeAccounts.Where(Function(f) f.IsDeleted = 0 And f.ID > 0)
                strSQL.AppendFormat(GetSQL_Update_DeliveryChargeAccount(adent, typConnection))
            Next

            For Each adent As cls_DeliveryChargeAccount In typDeliveryChargeAccounts.Where(Function(f) f.IsDeleted = 1 And f.ID > 0)
                strSQL.AppendFormat(GetSQL_Delete_DeliveryChargeAccount(adent, typConnection))
            Next

            Return strSQL.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the reference, account IDs and Default flag of the row with this ID and stamps
    ''' LastUpdated and UpdatedByID; DateCreated, CreatedByID and Active keep their stored values.
    ''' </summary>
    Private Shared Function GetSQL_Update_DeliveryChargeAccount(ByVal typdeliveryChargeAccount As DBStructure.cls_DeliveryChargeAccount, ByVal typConnection As clsConnectionVars)

        Try
            Dim strSQL As New StringBuilder
            strSQL.Append(" UPDATE DeliveryChargeAccount ")
            strSQL.Append(" SET ReferenceTypeEnum = " & typdeliveryChargeAccount.ReferenceTypeEnum)
            strSQL.Append(", ReferenceID = " & typdeliveryChargeAccount.ReferenceID)
            strSQL.Append(", ChargeAccountID = " & typdeliveryChargeAccount.ChargeAccountID)
            strSQL.Append(", CalculateAccountID = " & typdeliveryChargeAccount.CalculateAccountID)
            ' Default is reduced to a bit, so a value of 5 is written as 1 and 0 stays 0.
            strSQL.Append(", [Default] = " & IIf(typdeliveryChargeAccount.Default <> 0, 1, 0))
            strSQL.Append(", LastUpdated =  " & typConnection.dbcConnector.Date2SQL(Now))
            strSQL.Append(", UpdatedByID = " & typConnection.chlHandler.UserID)
            strSQL.Append(" WHERE ID = " & typdeliveryChargeAccount.ID)

            Return strSQL.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' No ID is supplied, and the created and updated stamps both take the current time and user.
    ''' </summary>
    Private Shared Function GetSQL_Insert_DeliveryChargeAccount(ByVal typdeliveryChargeAccount As DBStructure.cls_DeliveryChargeAccount, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As New StringBuilder
            strSQL.Append(" INSERT INTO DeliveryChargeAccount (ReferenceTypeEnum, ReferenceID, ChargeAccountID, CalculateAccountID, [Default], DateCreated, CreatedByID, LastUpdated, UpdatedByID) ")
            strSQL.Append(" VALUES (")
            strSQL.Append(" " & typdeliveryChargeAccount.ReferenceTypeEnum)
            strSQL.Append(", " & typdeliveryChargeAccount.ReferenceID)
            strSQL.Append(", " & typdeliveryChargeAccount.ChargeAccountID)
            strSQL.Append(", " & typdeliveryChargeAccount.CalculateAccountID)
            strSQL.Append(", " & IIf(typdeliveryChargeAccount.Default <> 0, 1, 0))
            strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(Now))
            strSQL.Append(", " & typConnection.chlHandler.UserID)
            strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(Now))
            strSQL.Append(", " & typConnection.chlHandler.UserID)
            strSQL.Append(") ")

            Return strSQL.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes the row by ID rather than marking it inactive.
    ''' </summary>
    Private Shared Function GetSQL_Delete_DeliveryChargeAccount(ByVal typdeliveryChargeAccount As DBStructure.cls_DeliveryChargeAccount, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As New StringBuilder


            strSQL.Append(" DELETE FROM DeliveryChargeAccount WHERE ID = " + typdeliveryChargeAccount.ID.ToString())


            Return strSQL.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class

    ''' <summary>
    ''' One delivery charge account row. ID 0 marks a row not yet stored, and IsDeleted 1 marks a
    ''' stored row for removal by the save method.
    ''' </summary>
    <Serializable()> _
Public Class cls_DeliveryChargeAccount
        Public ID As Int64
        Public ReferenceTypeEnum As enumDeliveryChargeReferenceType
        Public ReferenceID As Int64
        Public ChargeAccountID As Int64
        Public CalculateAccountID As Int64
        Public [Default] As Integer
        Public Active As Boolean
        Public DateCreated As DateTime
        Public CreatedById As Int64
        Public LastUpdated As DateTime
        Public UpdatedByID As Int64
        Public IsDeleted As Integer
    End Class
