''' <summary>
''' Reads and writes rows of the LoginAudit table, one row per login session, through the
''' connection's database connector. Lookups build a SELECT with GetSQL_LoginAudit and map its first
''' row with Populate_LoginAudit. InsertLoginAudit records a login, and LogOut later stamps
''' LogoutTime on that row by ID. Errors go to the connection's handler instead of propagating, so
''' callers always get a result object, string or flag back.
''' </summary>
Public Class clsLoginAudit

   ''' <summary>
   ''' Maps row lRow of the first table. An empty dataset returns a blank object with zero IDs. A
   ''' null LoginTime or LogoutTime keeps Date's default value. If a field fails to convert, the
   ''' error is reported and the partly filled object is still returned.
   ''' </summary>
   Public Shared Function Populate_LoginAudit(ByVal dtsDataset As System.Data.DataSet, _
                                ByVal typConnection As clsConnectionVars, _
                                Optional ByVal lRow As Long = 0) As cls_LoginAudit

      Dim typLoginAudit As New cls_LoginAudit

      Try
         Dim typTrueFalseError As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
         If typTrueFalseError <> DBConnector.TrueFalseErrorType.Error Then
            If typTrueFalseError = DBConnector.TrueFalseErrorType.False Then

               With dtsDataset.Tables(0).Rows(lRow)
                  typLoginAudit.ID = .Item("ID")
                  typLoginAudit.UserID = .Item("UserID")
                  typLoginAudit.IPAddress = .Item("IPAddress").ToString
                  typLoginAudit.MachineName = .Item("MachineName").ToString
                  If Not IsDBNull(.Item("LoginTime")) Then
                     typLoginAudit.LoginTime = .Item("LoginTime")
                  End If
                  typLoginAudit.VersionNumber = .Item("VersionNumber").ToString
                  If Not IsDBNull(.Item("LogoutTime")) Then
                     typLoginAudit.LogoutTime = .Item("LogoutTime")
                  End If

               End With
            End If

         Else
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If
      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try
      Return typLoginAudit

   End Function


   ''' <summary>
   ''' LoginTime is set by the server's getdate() in the generated SQL, so the object's own
   ''' LoginTime is ignored. Returns the connector's ExecSQL result, and also reports on failure.
   ''' </summary>
   Public Shared Function InsertLoginAudit(ByVal typLoginAudit As cls_LoginAudit, ByVal typConnection As clsConnectionVars) As Boolean
      Dim bSuccess As Boolean = False

      Try
         Dim strSQL As String = ""

         strSQL = GetSQL_Insert_LoginAudit(typLoginAudit, typConnection)
         bSuccess = typConnection.dbcConnector.ExecSQL(strSQL)
         If Not bSuccess Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If

      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try
      Return bSuccess
   End Function

   ''' <summary>
   ''' Sets LogoutTime to the server's current time for the given row. If an exception is reported,
   ''' the function ends without a Return and yields Boolean's default, False.
   ''' </summary>
   Public Shared Function LogOut(ByVal lLoginAuditID As Long, ByVal typConnection As clsConnectionVars) As Boolean

      Try
         Dim strSQL As String = ""

         strSQL = "UPDATE LoginAudit " & _
                  "SET [LogoutTime] = GetDate() " & _
                  "WHERE ID =" & lLoginAuditID

         Return typConnection.dbcConnector.ExecSQL(strSQL)

      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' ID is not in the column list, so the stored row's ID comes from the table, not from the
   ''' object. LogoutTime is written through Date2SQL even when unset, i.e. Date's default.
   ''' </summary>
   Public Shared Function GetSQL_Insert_LoginAudit(ByVal typLoginAudit As cls_LoginAudit, ByVal typConnection As clsConnectionVars) As String

      Dim strSQL As String = ""
      Try
         With typLoginAudit
            strSQL = " INSERT INTO [LoginAudit] "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  [UserID] "
            strSQL = strSQL & ", [IPAddress] "
            strSQL = strSQL & ", [MachineName] "
            strSQL = strSQL & ", [LoginTime] "
            strSQL = strSQL & ", [VersionNumber] "
            strSQL = strSQL & ", [LogoutTime] "
            strSQL = strSQL & " ) "
            strSQL = strSQL & " VALUES "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  " & .UserID
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.IPAddress)
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.MachineName)
            strSQL = strSQL & ", getdate()"
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.VersionNumber)
            strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.LogoutTime)
            strSQL = strSQL & " ) "

         End With

      Catch excError As System.Exception
         ' On failure the builder returns a statement that calls LogCriticalError with this
         ' method's name. The caller still executes something, and the failure is recorded
         ' server-side.
         strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try
      Return strSQL

   End Function
   Public Shared Function GetSQL_Delete_LoginAudit(ByVal typLoginAudit As cls_LoginAudit, ByVal typConnection As clsConnectionVars) As String

      Dim strSQL As String = ""
      Try
         strSQL = " DELETE [LoginAudit] "
         strSQL = strSQL & " WHERE "
         strSQL = strSQL & " [ID] = " & typLoginAudit.ID
      Catch excError As System.Exception
         strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try
      Return strSQL
   End Function

   ''' <summary>
   ''' sCondition is appended verbatim after FROM, so it must carry its own WHERE or ORDER BY
   ''' keyword. The trailing space after the table name separates the two.
   ''' </summary>
   Public Shared Function GetSQL_LoginAudit(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

      Dim strSQL As String = ""

      Try
         strSQL = " SELECT "
         strSQL = strSQL & "  [ID] "
         strSQL = strSQL & ", [UserID] "
         strSQL = strSQL & ", [IPAddress] "
         strSQL = strSQL & ", [MachineName] "
         strSQL = strSQL & ", [LoginTime] "
         strSQL = strSQL & ", [VersionNumber] "
         strSQL = strSQL & ", [LogoutTime] "
         strSQL = strSQL & " FROM [LoginAudit] "

         strSQL = strSQL & sCondition

      Catch excError As System.Exception
         strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try
      Return strSQL

   End Function


   ''' <summary>
   ''' Delegates to the string overload with a WHERE clause on ID. A missing ID gives a blank
   ''' object.
   ''' </summary>
   Public Shared Function GetLoginAudit(ByVal lLoginAuditID As Long, ByVal typConnection As clsConnectionVars) As cls_LoginAudit

      Dim typLoginAudit As New cls_LoginAudit
      Try
         typLoginAudit = GetLoginAudit(" WHERE [ID] = " & lLoginAuditID, typConnection)

      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try

      Return typLoginAudit
   End Function

   Public Shared Function GetLoginAudit(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_LoginAudit

      Dim typLoginAudit As New cls_LoginAudit
      Dim strSQL As String = ""

      Try
         strSQL = GetSQL_LoginAudit(typConnection, sSearchClause)

         ' Only row 0 is mapped, so a clause that matches several rows returns just the first.
         typLoginAudit = Populate_LoginAudit(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try

      Return typLoginAudit
   End Function
End Class
Public Class cls_LoginAudit
   Public ID As Long
   Public UserID As Long
   Public IPAddress As String = ""
   Public MachineName As String = ""
   Public LoginTime As Date
   Public VersionNumber As String = ""
   Public LogoutTime As Date
End Class
