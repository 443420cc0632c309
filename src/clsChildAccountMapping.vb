''' <summary>
''' Reads, writes and synchronises rows of the ChildAccountMapping table, which pairs a child
''' database account (ChildAccountID) with an AccountID. GetSQL_ChildAccountMapping builds the
''' select, GetChildAccountMapping runs it, and Populate_ChildAccountMapping turns a row into a
''' cls_ChildAccountMapping, storing the loaded AccountID as _OrigAccountID. SaveChildAccountMapping
''' compares AccountID with that stored value inside paired transactions on the main and child
''' databases. It updates each mapping and clears the child's RequiresApproval flag for changed
''' accounts, then mails the child about newly mapped ones. The GetSQL_* builders only return SQL
''' text for other methods to run, and return an EXEC LogCriticalError call instead when building
''' fails.
''' </summary>
Public Class clsChildAccountMapping


    ''' <summary>
    ''' Fills a new mapping from row lRow of the view. When the view has lRow rows or fewer, the
    ''' object keeps its default values and no error is raised. The returned object is never
    ''' Nothing, so a null check cannot tell a missing row from a found one.
    ''' </summary>
    Public Shared Function Populate_ChildAccountMapping(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ChildAccountMapping
        Dim typChildAccountMapping As New cls_ChildAccountMapping
        Dim dtrRowView As DataRowView
        Try

            ' A missing or table-less DataView is reported to Err_Handler here. GetChildAccountMapping
            ' passes one only when its query failed, not when no rows came back.
            If (dtvView Is Nothing OrElse dtvView.Table Is Nothing) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' With 3 rows, lRow 0 to 2 are read and lRow 3 is skipped.
                If (dtvView.Count > lRow) Then
                    dtrRowView = dtvView.Item(CInt(lRow))

                    ' Every column except LastUpdated is converted without a DBNull check, so a
                    ' null value makes the conversion throw. The catch reports it, and the partly
                    ' filled object is still returned.
                    typChildAccountMapping.ID = CLng(dtrRowView.Item("ID"))
                    typChildAccountMapping.CompanyChildID = CLng(dtrRowView.Item("CompanyChildID"))
                    typChildAccountMapping.ChildAccountID = CLng(dtrRowView.Item("ChildAccountID"))
                    typChildAccountMapping.ChildAccountCode = dtrRowView.Item("ChildAccountCode").ToString
                    typChildAccountMapping.ChildAccountDesc = dtrRowView.Item("ChildAccountDesc").ToString
                    typChildAccountMapping.AccountID = CLng(dtrRowView.Item("AccountID"))
                    typChildAccountMapping.LastUserID = CLng(dtrRowView.Item("LastUserID"))
                    If (Not IsDBNull(dtrRowView.Item("LastUpdated"))) Then typChildAccountMapping.LastUpdated = CDate(dtrRowView.Item("LastUpdated"))

                    ' OrigAccountID exists only because the select returns AccountID a second time
                    ' under that alias. It keeps the loaded account so that
                    ' SaveChildAccountMapping and SendChildEmail can pick out changed and newly
                    ' mapped rows.
                    typChildAccountMapping._OrigAccountID = CLng(dtrRowView.Item("OrigAccountID"))

                    dtrRowView = Nothing

                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChildAccountMapping
    End Function

    ''' <summary>
    ''' Runs the ID-keyed update built by GetSQL_Update_ChildAccountMapping through ExecSQL rather
    ''' than ExecTransaction. When ExecSQL returns False, the connector's last error is reported.
    ''' </summary>
    Public Shared Function UpdateChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = clsChildAccountMapping.GetSQL_Update_ChildAccountMapping(typChildAccountMapping, typConnection)
            bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            If (Not bOK) Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateChildAccountMapping, but with the insert text, so no ID is
    ''' supplied and the server sets LastUpdated.
    ''' </summary>
    Public Shared Function InsertChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = clsChildAccountMapping.GetSQL_Insert_ChildAccountMapping(typChildAccountMapping, typConnection)
            bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            If (Not bOK) Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Updates every mapping in the list on the main connection and flags the child's account when
    ''' the mapping changed. Both connections stay in open transactions until all rows succeed, and
    ''' any failure rolls both back. Every path that gets past OpenConnection closes the child
    ''' connection before returning.
    ''' </summary>
    Public Shared Function SaveChildAccountMapping(ByVal typCompanyChild As cls_CompanyChild, _
                                         ByVal lstAccountMappings As List(Of cls_ChildAccountMapping), _
                                         ByVal typConnection As clsConnectionVars) As Boolean

        ' Declared without a value, so bOK starts False. With an empty list the loop never sets
        ' it, so nothing is committed, both transactions are rolled back and False is returned.
        Dim bOK As Boolean
        Dim dbcChild As New DBConnector.SQLServer
        Try
            Dim i As Integer

            Dim sSQL As String = ""
            Dim sPwd As String = ""
            Dim clsEncryption As New CommonLibrary.Encryption
            With typCompanyChild

                ' Decrypt Password
                sPwd = .Password
                clsEncryption.Decrypt(sPwd)


                ' Connect To Child Database
                If (Not dbcChild.OpenConnection(.IPAddress, CStr(.PortNumber), .DatabaseName, .UserName, sPwd)) Then
                    ' A failed connection is shown through MLMsg_Handler rather than Err_Handler,
                    ' and no transaction has been started yet that would need rolling back.
                    typConnection.chlHandler.MLMsg_Handler("clsChildAccountMapping", MsgBoxStyle.Exclamation, dbcChild.GetErrorException.Message)
                    Return False
                End If

                ' The child transaction starts first, so if the main transaction then fails to
                ' start, the child one must be rolled back before closing.
                If (Not dbcChild.BeginTransaction()) Then
                    dbcChild.CloseDatabase()
                    Return False
                End If
            End With

            If (Not typConnection.dbcConnector.BeginTransaction()) Then
                dbcChild.RollbackTransaction()
                dbcChild.CloseDatabase()
                Return False
            End If

            For i = 0 To (lstAccountMappings.Count - 1)

                sSQL = clsChildAccountMapping.GetSQL_Update_ChildAccountMapping(lstAccountMappings.Item(i), typConnection)

                ' Each update runs inside the main transaction opened above. The first row that
                ' fails ends the loop with bOK False.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If (Not bOK) Then Exit For

                ' Clear the Approval Required Flag on the CHILD Account if the Account has been changed
                With lstAccountMappings.Item(i)
                    ' Only a mapping whose AccountID differs from its loaded value touches the
                    ' child. For example, _OrigAccountID 5 with AccountID 7 clears
                    ' RequiresApproval on the child FMS_Account row whose ID is ChildAccountID,
                    ' while 5 with 5 skips it.
                    If bOK And (.AccountID <> ._OrigAccountID) Then
                        sSQL = "UPDATE FMS_Account SET RequiresApproval = 0 WHERE ID = " & CStr(.ChildAccountID)
                        bOK = dbcChild.ExecTransaction(sSQL)
                        If (Not bOK) Then Exit For
                    End If
                End With


            Next

            ' The main transaction commits before the child one. If the child commit then fails,
            ' the main commit has already happened by the time the rollbacks below run.
            If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
            If bOK Then bOK = dbcChild.CommitTransaction()

            If Not bOK Then
                dbcChild.RollbackTransaction()
                typConnection.dbcConnector.RollbackTransaction()
                ' Only the main connector's error is reported here. A failure on the child
                ' connection produces no message from this method unless the main connector also
                ' holds an error.
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
            dbcChild.CloseDatabase()

            ' Runs only when the save succeeded. SendChildEmail catches its own errors, so it
            ' cannot change the returned result.
            If bOK Then SendChildEmail(typCompanyChild, lstAccountMappings, typConnection)
            Return bOK

        Catch ex As Exception
            ' Both rollbacks are attempted even if a transaction was never begun, because the
            ' exception may come from any step above.
            dbcChild.RollbackTransaction()
            dbcChild.CloseDatabase()
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists only mappings that had no account when loaded (_OrigAccountID 0) and now point at one,
    ''' one tab-indented line each: a tab, then "4000 - Sales", then CRLF. Moving a mapping from one
    ''' account to another is not listed, and when no mapping qualifies, no mail is sent.
    ''' </summary>
    Private Shared Sub SendChildEmail(typChild As cls_CompanyChild, lstAccountMappings As List(Of cls_ChildAccountMapping), typConnection As clsConnectionVars)
        Try

            Dim sEmailMessage As String = ""
            Dim sEmailSubject As String = ""


            Dim sAccountList As String = ""

            For i As Integer = 0 To lstAccountMappings.Count - 1
                With lstAccountMappings(i)
                    If (._OrigAccountID = 0 And .AccountID > 0) Then
                        sAccountList = sAccountList & vbTab & .ChildAccountCode & " - " & .ChildAccountDesc & vbCrLf
                    End If

                End With
            Next
            If (sAccountList = "") Then
                Exit Sub
            End If

            ' The account list and the child's CompanyCode fill the multilingual templates, and
            ' SendChildMail delivers the result to the child company.
            sEmailMessage = typConnection.chlHandler.GetMLMessage("AccountMappedEmailMessage", sAccountList)
            sEmailSubject = typConnection.chlHandler.GetMLMessage("AccountMappedEmailSubject", typChild.CompanyCode)
            clsCompanyChild.SendChildMail(typChild, sEmailSubject, sEmailMessage, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one T-SQL batch. It inserts the mapping when no row matches its CompanyChildID and
    ''' ChildAccountID; otherwise it refreshes only the code and description, leaving AccountID and
    ''' LastUserID as they are. The batch runs on the passed connector inside the caller's
    ''' transaction, and a False result is returned without a rollback, leaving that to the caller.
    ''' </summary>
    Public Shared Function SaveChildAccountMappingFromChild(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal dbcConnector As DBConnector.iDatabaseInterface, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""

            With typChildAccountMapping

                sSQL = " IF NOT EXISTS(SELECT ID FROM ChildAccountMapping WHERE CompanyChildID = " & CStr(.CompanyChildID)
                sSQL = sSQL & " AND ChildAccountID = " & CStr(.ChildAccountID) & " ) " & vbCrLf
                sSQL = sSQL & " BEGIN " & vbCrLf
                ' The insert text quotes its strings with typConnection.dbcConnector.Str2SQL,
                ' while the update branch uses the passed connector's Str2SQL.
                sSQL = sSQL & clsChildAccountMapping.GetSQL_Insert_ChildAccountMapping(typChildAccountMapping, typConnection) & vbCrLf
                sSQL = sSQL & " END ELSE "
                sSQL = sSQL & " BEGIN " & vbCrLf
                sSQL = sSQL & "   UPDATE ChildAccountMapping SET ChildAccountCode = " & dbcConnector.Str2SQL(.ChildAccountCode)
                sSQL = sSQL & "   , ChildAccountDesc = " & dbcConnector.Str2SQL(.ChildAccountDesc)
                sSQL = sSQL & "   WHERE CompanyChildID = " & CStr(.CompanyChildID) & " AND ChildAccountID = " & CStr(.ChildAccountID) & vbCrLf
                sSQL = sSQL & " END "


                bOK = dbcConnector.ExecTransaction(sSQL)

            End With

        Catch ex As Exception
            ' An exception rolls back the caller's transaction; a plain False result from
            ' ExecTransaction does not.
            dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Deletes by the same CompanyChildID and ChildAccountID pair the upsert above matches on,
    ''' inside the caller's transaction. Unlike the upsert, it reports an exception without rolling
    ''' back.
    ''' </summary>
    Public Shared Function DeleteChildAccountMappingFromChild(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal dbcConnector As DBConnector.iDatabaseInterface, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""

            With typChildAccountMapping

                sSQL = " DELETE FROM ChildAccountMapping WHERE CompanyChildID = " & CStr(.CompanyChildID)
                sSQL = sSQL & " AND ChildAccountID = " & CStr(.ChildAccountID)

                bOK = dbcConnector.ExecTransaction(sSQL)

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Builds the insert without an ID column and stamps LastUpdated with the server's getdate().
    ''' The two text fields pass through Str2SQL, while numeric fields are concatenated as CStr
    ''' values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typChildAccountMapping
                sSQL = " INSERT INTO [ChildAccountMapping] "
                sSQL = sSQL & " ( "


                sSQL = sSQL & "  [CompanyChildID] "
                sSQL = sSQL & ", [ChildAccountID] "
                sSQL = sSQL & ", [ChildAccountCode] "
                sSQL = sSQL & ", [ChildAccountDesc] "
                sSQL = sSQL & ", [AccountID] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [LastUpdated] "

                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "


                sSQL = sSQL & "  " & CStr(.CompanyChildID)
                sSQL = sSQL & ", " & CStr(.ChildAccountID)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ChildAccountCode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ChildAccountDesc)
                sSQL = sSQL & ", " & CStr(.AccountID)
                sSQL = sSQL & ", " & CStr(.LastUserID)
                sSQL = sSQL & ", getdate() "

                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            ' On failure, the caller receives an EXEC LogCriticalError call naming this method
            ' instead of a half-built statement, so running the returned text never executes
            ' partial SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column, CompanyChildID and ChildAccountID included, on the row whose ID
    ''' matches. The object must therefore carry the row's ID, as Populate_ChildAccountMapping sets
    ''' it.
    ''' </summary>
    Public Shared Function GetSQL_Update_ChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typChildAccountMapping
                sSQL = " UPDATE [ChildAccountMapping] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [CompanyChildID] = " & CStr(.CompanyChildID)
                sSQL = sSQL & ", [ChildAccountID] = " & CStr(.ChildAccountID)
                sSQL = sSQL & ", [ChildAccountCode] = " & typConnection.dbcConnector.Str2SQL(.ChildAccountCode)
                sSQL = sSQL & ", [ChildAccountDesc] = " & typConnection.dbcConnector.Str2SQL(.ChildAccountDesc)
                sSQL = sSQL & ", [AccountID] = " & CStr(.AccountID)
                sSQL = sSQL & ", [LastUserID] = " & CStr(.LastUserID)
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & " WHERE "

                sSQL = sSQL & " [ID] "

                sSQL = sSQL & " = "
                sSQL = sSQL & CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function


    ''' <summary>
    ''' Deletes the single row keyed by the mapping's ID. Like the other builders, it only returns
    ''' text and runs nothing.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [ChildAccountMapping] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & CStr(typChildAccountMapping.ID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended straight after the join clause, so it must start with a space and
    ''' supply its own keyword, for example " WHERE ChildAccountMapping.CompanyChildID = 3".
    ''' </summary>
    Public Shared Function GetSQL_ChildAccountMapping(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ChildAccountMapping].[ID] "
            sSQL = sSQL & ", [ChildAccountMapping].[CompanyChildID] "
            sSQL = sSQL & ", [ChildAccountMapping].[ChildAccountID] "
            sSQL = sSQL & ", [ChildAccountMapping].[ChildAccountCode] "
            sSQL = sSQL & ", [ChildAccountMapping].[ChildAccountDesc] "
            sSQL = sSQL & ", [ChildAccountMapping].[AccountID] "
            sSQL = sSQL & ", [ChildAccountMapping].[LastUserID] "
            sSQL = sSQL & ", [ChildAccountMapping].[LastUpdated] "

            ' Selecting AccountID a second time gives Populate_ChildAccountMapping the
            ' OrigAccountID column it stores for change detection.
            sSQL = sSQL & ", [ChildAccountMapping].[AccountID] AS [OrigAccountID] "

            ' AccountNo and AccountName come from GetSQL_MLField over FMS_Account and its language
            ' table; Populate_ChildAccountMapping does not read them.
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountNo", "FMS_Account", "FMS_Account_ML", "AccountCode")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "AccountDesc")
            sSQL = sSQL & " FROM [ChildAccountMapping] "

            ' The LEFT JOINs keep mappings whose AccountID matches no FMS_Account row. Putting the
            ' LanguageID test in the join condition keeps those rows even when the current
            ' language has no translation.
            sSQL = sSQL & " LEFT JOIN FMS_Account ON FMS_Account.ID = ChildAccountMapping.AccountID "
            sSQL = sSQL & " LEFT JOIN FMS_Account_ML ON (FMS_Account_ML.FMS_AccountID = FMS_Account.ID "
            sSQL = sSQL & " AND FMS_Account_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID) & ")"

            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Runs the select with sSearchClause and converts the result into an object. When
    ''' DatasetIsEmpty does not report True, a view over the first table is passed on, and with lRow
    ''' left at 0 only the first row is read.
    ''' </summary>
    Public Shared Function GetChildAccountMapping(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ChildAccountMapping
        Dim typChildAccountMapping As New cls_ChildAccountMapping
        Try
            Dim sSQL As String = ""
            Dim dsDataSet As DataSet
            Dim dtvDataView As New DataView
            sSQL = GetSQL_ChildAccountMapping(typConnection, sSearchClause)
            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dsDataSet) <> TriState.True Then
                dtvDataView = New DataView(dsDataSet.Tables(0))
            End If
            typChildAccountMapping = Populate_ChildAccountMapping(dtvDataView, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChildAccountMapping
    End Function
End Class
