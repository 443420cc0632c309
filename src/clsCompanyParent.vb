' Maps the CompanyParent table to cls_CompanyParent objects and back. Reads go from
' GetCompanyParent through GetSQL_CompanyParent and the connector's GetDataSet into
' Populate_CompanyParent. Writes go from InsertCompanyParent or UpdateCompanyParent through the
' matching GetSQL_ builder to ExecSQL. Every method takes a clsConnectionVars, using its
' dbcConnector for database work and its chlHandler to report failures instead of throwing, so
' callers get a blank object, False or a fallback SQL string. Populate_ChildParent builds a parent
' from the live connection's settings, and SendParentMail sends mail using settings kept in
' parameters.
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security
Imports System.Reflection
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsCompanyParent

#Region "Populate Functions"

''' <summary>
''' Copies row lRow of the first table into a new cls_CompanyParent, with lRow defaulting to 0, the
''' first row. When DatasetIsEmpty reports True no case matches, so the caller gets an object with
''' ID 0 and empty strings. Columns are read by name, so they must be the ones selected by
''' GetSQL_CompanyParent.
''' </summary>
Public Shared Function Populate_CompanyParent(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CompanyParent
    Dim typCompanyParent As New cls_CompanyParent

Try

    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.False
            With dtsDataset.Tables(0).Rows(lRow)
                ' ID and PortNumber are assigned without ToString, so a DBNull there throws and
                ' goes to the Catch, and the object comes back with only the fields set before it.
                typCompanyParent.ID = .Item("ID")
                ' ToString turns DBNull into an empty string, so null text columns load as blank.
                typCompanyParent.CompanyCode = .Item("CompanyCode").ToString
                typCompanyParent.IPAddress = .Item("IPAddress").ToString
                typCompanyParent.PortNumber = .Item("PortNumber")
                typCompanyParent.DatabaseName = .Item("DatabaseName").ToString
                typCompanyParent.UserName = .Item("UserName").ToString
                typCompanyParent.Password = .Item("Password").ToString
            End With
        ' Error means the dataset check itself failed; the connector's stored exception is
        ' reported and the blank object is still returned.
        Case TrueFalseErrorType.Error
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name _
                                , typConnection.dbcConnector.GetErrorException _
                                , MsgBoxStyle.Critical)
    End Select

Catch ex As Exception
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try

    Return typCompanyParent
End Function

#End Region
#Region "Update CompanyParent"

''' <summary>
''' Builds the UPDATE text and runs it, returning ExecSQL's result. If the builder failed, it hands
''' back an EXEC LogCriticalError call, and that is what gets executed. The row is chosen by the
''' object's ID, so a blank object with ID 0 only matches a row whose ID is 0.
''' </summary>
Public Shared Function UpdateCompanyParent(ByVal typCompanyParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As Boolean
Dim sSQL As String = ""
    UpdateCompanyParent = False
Try

    sSQL = GetSQL_Update_CompanyParent(typCompanyParent, typConnection)

    UpdateCompanyParent = typConnection.dbcConnector.ExecSQL(sSQL)

    ' A False from ExecSQL is reported with the connector's last exception, and the caller still
    ' gets False.
    If UpdateCompanyParent = False Then
        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name _
                            , typConnection.dbcConnector.GetErrorException _
                            , MsgBoxStyle.Critical)
    End If

Catch ex As Exception
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try
End Function

#End Region
#Region "Insert CompanyParent"

''' <summary>
''' Follows the same flow as UpdateCompanyParent but with the INSERT text. The object's ID is not
''' written, and nothing here reads back the ID the new row gets.
''' </summary>
Public Shared Function InsertCompanyParent(ByVal typCompanyParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As Boolean
Dim sSQL As String = ""
    InsertCompanyParent = False
Try

    sSQL = GetSQL_Insert_CompanyParent(typCompanyParent, typConnection)

    InsertCompanyParent = typConnection.dbcConnector.ExecSQL(sSQL)


    If InsertCompanyParent = False Then
        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name _
                            , typConnection.dbcConnector.GetErrorException _
                            , MsgBoxStyle.Critical)
    End If

Catch ex As Exception
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try
End Function

#End Region
#Region "CompanyParent Functions"

''' <summary>
''' Concatenates an INSERT for every column except ID. Text fields pass through Str2SQL, while
''' PortNumber is written as a bare number; for example, 5000 adds ", 5000" to VALUES. The column
''' list and the VALUES list must stay in the same order.
''' </summary>
Public Shared Function GetSQL_Insert_CompanyParent(ByVal typCompanyParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As String
    GetSQL_Insert_CompanyParent = ""
Try

    With typCompanyParent
        '      Update SQl Here for Insert Command
                GetSQL_Insert_CompanyParent = " INSERT INTO [CompanyParent] "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & " ( "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & "  [CompanyCode] "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", [IPAddress] "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", [PortNumber] "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", [DatabaseName] "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", [UserName] "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", [Password] "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & " ) "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & " VALUES "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & " ( "
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & "  " & typConnection.dbcConnector.Str2SQL(.CompanyCode)
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", " & CStr(.PortNumber)
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", " & typConnection.dbcConnector.Str2SQL(.DatabaseName)
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", " & typConnection.dbcConnector.Str2SQL(.UserName)
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & ", " & typConnection.dbcConnector.Str2SQL(.Password)
                GetSQL_Insert_CompanyParent = GetSQL_Insert_CompanyParent & " ) "
    End With

Catch ex As Exception
    ' On failure the result becomes, for example, EXEC LogCriticalError
    ' 'GetSQL_Insert_CompanyParent', so the caller runs that instead of a partial INSERT.
    GetSQL_Insert_CompanyParent = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try
End Function

''' <summary>
''' Builds an UPDATE that sets every column but ID and keys on ID; for ID 7 the text ends in " WHERE
''' [ID]  = 7".
''' </summary>
Public Shared Function GetSQL_Update_CompanyParent(ByVal typCompanyParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As String
    GetSQL_Update_CompanyParent = ""
Try

    With typCompanyParent
            '      Update SQl Here for Update Command
                GetSQL_Update_CompanyParent = " UPDATE [CompanyParent] "
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & " SET "
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & "  [CompanyCode] = " & typConnection.dbcConnector.Str2SQL(.CompanyCode)
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & ", [IPAddress] = " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & ", [PortNumber] = " & CStr(.PortNumber)
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & ", [DatabaseName] = " & typConnection.dbcConnector.Str2SQL(.DatabaseName)
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & ", [UserName] = " & typConnection.dbcConnector.Str2SQL(.UserName)
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & " WHERE "
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & " [ID] "
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & " = "
                GetSQL_Update_CompanyParent = GetSQL_Update_CompanyParent & CStr(.ID)
    End With

Catch ex As Exception
    GetSQL_Update_CompanyParent = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try
End Function

''' <summary>
''' Builds a DELETE keyed only on the object's ID; for example, ID 7 gives " DELETE [CompanyParent]
''' WHERE  [ID] = 7". No method in this class runs it.
''' </summary>
Public Shared Function GetSQL_Delete_CompanyParent(ByVal typCompanyParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As String
    GetSQL_Delete_CompanyParent = ""
Try


                GetSQL_Delete_CompanyParent = " DELETE [CompanyParent] "
                GetSQL_Delete_CompanyParent = GetSQL_Delete_CompanyParent & " WHERE "
                GetSQL_Delete_CompanyParent = GetSQL_Delete_CompanyParent & " [ID] = " & CStr(typCompanyParent.ID)

Catch ex As Exception
    GetSQL_Delete_CompanyParent = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try
End Function

''' <summary>
''' sCondition is appended as given right after FROM, so it must carry its own leading space and
''' keyword, as in " WHERE [ID] = 3". The default empty string selects every row.
''' </summary>
Public Shared Function GetSQL_CompanyParent(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

    GetSQL_CompanyParent = ""
Try

    '   Here we assign all the fields we want to select
    '   make sure that the order is the same as in the populate function
    GetSQL_CompanyParent = " SELECT "
    GetSQL_CompanyParent = GetSQL_CompanyParent & "  [ID] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & ", [CompanyCode] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & ", [IPAddress] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & ", [PortNumber] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & ", [DatabaseName] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & ", [UserName] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & ", [Password] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & " FROM [CompanyParent] "
    GetSQL_CompanyParent = GetSQL_CompanyParent & sCondition

Catch ex As Exception
    GetSQL_CompanyParent = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try

End Function

''' <summary>
''' Loads the whole table and keeps only row 0. With no condition or ORDER BY, which row that is
''' depends on the database, and an empty table yields a blank object with ID 0.
''' </summary>
Public Shared Function GetCompanyParent(ByVal typConnection As clsConnectionVars) As cls_CompanyParent
    GetCompanyParent = New cls_CompanyParent

Try
    GetCompanyParent = Populate_CompanyParent(typConnection.dbcConnector.GetDataSet(GetSQL_CompanyParent(typConnection)), _
                          typConnection, 0)

Catch ex As Exception
    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
End Try
End Function

#End Region
    ''' <summary>
    ''' Fills a parent from the settings of the connection now in use and takes only CompanyCode
    ''' from the child. ID stays 0, so the result is tied to no CompanyParent row. The cast needs
    ''' the connector to be a DBConnector.SQLServer; any other connector throws, the error is
    ''' reported, and the object comes back without connection fields.
    ''' </summary>
    Public Shared Function Populate_ChildParent(ByVal typCompanyChild As cls_CompanyChild, ByVal typConnection As clsConnectionVars) As cls_CompanyParent
        Dim typCompanyParent As New cls_CompanyParent

        Try
            'use current DB info to ensure password access correct
            Dim enc As New Encryption("CommonLibrary.Encryption")
            Dim objSQL As DBConnector.SQLServer = CType(typConnection.dbcConnector, DBConnector.SQLServer)
            typCompanyParent.CompanyCode = typCompanyChild.CompanyCode
            typCompanyParent.IPAddress = objSQL.IPAddress
            ' Val reads the leading number of the port text, so "5000" gives 5000 and text with no
            ' leading digits gives 0.
            typCompanyParent.PortNumber = Val(objSQL.PortNo)
            typCompanyParent.DatabaseName = objSQL.DatabaseName
            typCompanyParent.UserName = objSQL.UserName
            typCompanyParent.Password = objSQL.Password
            enc.Encrypt(typCompanyParent.Password)
            ' This only clears the local reference; the connector held by typConnection is
            ' untouched.
            objSQL = Nothing


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCompanyParent
    End Function

    ''' <summary>
    ''' Returns False if the email setup is missing or an exception occurs. It returns True once a
    ''' send has been attempted, even if SendMail failed and a warning was shown.
    ''' </summary>
    Public Shared Function SendParentMail(typParent As cls_CompanyParent, sSubject As String, sMessage As String, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            ' The EMAILING_TYPE result is made numeric with Val and then turned back into text as
            ' the Code for the EMAIL_SETUP lookup; for example, a result of 2 selects the
            ' EMAIL_SETUP entry with Code "2".
            Dim lEmailType As Long = Val(typConnection.prmParameters.GetParamID("EMAILING_TYPE", SearchParam_Types.NumField1, CStr(4), SearchParam_SortByTypes.SortOrder))
            Dim typEmailSetup As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, CStr(lEmailType))
            ' An ID of 0 means no EMAIL_SETUP entry matched, so the user is warned and nothing is
            ' sent.
            If typEmailSetup.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("MultiCompanyEmailMissingDetails", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' TextField1 goes to the mailer's constructor, and Description and TextField2 become
            ' the last two SendMail arguments.
            Dim clsMailer As New CentralHandlerLibrary.clsMail(typEmailSetup.TextField1)
            If clsMailer.SendMail(sSubject, sMessage, typEmailSetup.Description, typEmailSetup.TextField2) = False Then
                typConnection.chlHandler.MLMsg_Handler("MultiCompanyEmailError", MsgBoxStyle.Exclamation, clsMailer.ErrorException.Message)
            End If
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class
