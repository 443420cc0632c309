' Maps rows of the CreditorGLAccount table, which link a creditor to a GL account and a GL
' location, into cls_CreditorGLAccount objects, and builds the SQL to read, insert, update and
' delete those rows. GetSQL_CreditorGLAccount produces the SELECT that both list readers use. The
' two Populate_CreditorGLAccount overloads turn one result row into an object.
' GetCreditorGLAccounts fills a creditor's CreditorGLAccounts array or returns a new array.
' SaveCreditorGLAccounts replaces a creditor's links by deleting every row for that creditor and
' then inserting each array entry. Caught exceptions go to chlHandler.Err_Handler, and the method
' then returns whatever value it had already set.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsCreditorGLAccount
    ''' <summary>
    ''' Reads row lRow of a DataView, but only the four ID columns. The text fields of the result
    ''' stay unset even when the view came from GetSQL_CreditorGLAccount.
    ''' </summary>
    Public Shared Function Populate_CreditorGLAccount(ByVal dtvDataView As DataView, _
                                                      ByVal typConnection As clsConnectionVars, _
                                                      Optional ByVal lRow As Long = 0) As cls_CreditorGLAccount

        Dim typReturn As New cls_CreditorGLAccount

        Try
            'If we haven't got a dataview, log the error and notify the user
            If dtvDataView Is Nothing Then
                ' A view that is Nothing is treated as a failed query, so the connector's stored
                ' error is the one reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' An empty view skips the copy and returns the blank object created above.
                If dtvDataView.Count > 0 Then
                    'get the details from the dataview
                    With dtvDataView.Item(lRow)

                        ' An lRow past the end, or a DBNull in any of these columns, throws and
                        ' lands in the Catch. Fields assigned before the failing one keep their
                        ' values.
                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.CreditorID = CLng(.Item("CreditorID"))
                        typReturn.GLAccountID = CLng(.Item("GLAccountID"))
                        typReturn.GLLocationID = CLng(.Item("GLLocationID"))
                    End With
                End If
            End If

        Catch ex As Exception 'catch any errors
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Always returns an object, never Nothing. Callers can only tell a miss from a hit by
        ' inspecting its fields.
        Return typReturn 'return the record
    End Function
    ''' <param name="dtsDataset">dataset containing all the data to be populated</param>
    ''' <param name="lRow">row wihtin the dataset to be populated, default first row</param>
    ''' <returns>the populated cls_CreditorGLAccount</returns>

    Public Shared Function Populate_CreditorGLAccount(ByVal dtsDataset As DataSet, _
                                                      ByVal typConnection As clsConnectionVars, _
                                                      Optional ByVal lRow As Long = 0) As cls_CreditorGLAccount

        ' The DataSet overload reads row lRow of the first table and, unlike the DataView
        ' overload, also fills the account and location text fields.
        Dim typReturn As New cls_CreditorGLAccount

        Try
            'If we haven't got a dataset, log the error and notify the user
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' DatasetIsEmpty has three results. Error means the fetch failed and False means
                ' rows exist. True (no rows) has no Case, so the blank object is returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'get the details from the dataset
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' Rows(lRow) throws when lRow is outside the table, and the Catch then
                        ' reports it.
                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.CreditorID = CLng(.Item("CreditorID"))
                        typReturn.GLAccountID = CLng(.Item("GLAccountID"))
                        typReturn.GLLocationID = CLng(.Item("GLLocationID"))

                        ' These column names are the aliases produced by GetSQL_CreditorGLAccount.
                        ' Because of its LEFT JOINs they can be DBNull, and ToString turns that
                        ' into an empty string.
                        typReturn._GLAccount = .Item("GL_AccountNo").ToString
                        typReturn._GLAccountName = .Item("AccountName").ToString
                        typReturn._GLLocation = .Item("GL_Location").ToString
                        typReturn._GLLocationName = .Item("GL_LocationName").ToString

                    End With
            End Select
        Catch ex As Exception 'catch any errors
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn 'return the record
    End Function

    ''' <summary>
    ''' Runs a single insert through ExecSQL rather than ExecTransaction. Returns True only when
    ''' ExecSQL reports success.
    ''' </summary>
    Public Shared Function InsertCreditorGLAccount(ByVal typCreditorGLAccount As cls_CreditorGLAccount, _
                                                   ByVal typConnection As clsConnectionVars) As Boolean
        InsertCreditorGLAccount = False 'initialise the function to false
        Try
            Dim stSQL As String = "" 'declare and empty the sql string
            ' If the builder hit an exception, stSQL holds its EXEC LogCriticalError statement,
            ' and that is what ExecSQL runs.
            stSQL = GetSQL_Insert_CreditorGLAccount(typCreditorGLAccount, typConnection) 'load the sql string with the sql to run

            If typConnection.dbcConnector.ExecSQL(stSQL) Then 'run the sql
                InsertCreditorGLAccount = True 'Running the sql is successful then return true
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ID is left out of the column list so the database supplies it. The three IDs are appended as
    ''' bare numbers. For example, CreditorID 12, GLAccountID 40 and GLLocationID 3 give "(
    ''' [CreditorID], [GLAccountID], [GLLocationID] ) VALUES ( 12, 40, 3 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_CreditorGLAccount(ByVal typCreditorGLAccount As cls_CreditorGLAccount, _
                                                           ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_CreditorGLAccount = ""
        Try
            With typCreditorGLAccount

                GetSQL_Insert_CreditorGLAccount = " INSERT INTO [CreditorGLAccount] "
                GetSQL_Insert_CreditorGLAccount &= " ( "
                GetSQL_Insert_CreditorGLAccount &= "  [CreditorID] "
                GetSQL_Insert_CreditorGLAccount &= ", [GLAccountID] "
                GetSQL_Insert_CreditorGLAccount &= ", [GLLocationID] "
                GetSQL_Insert_CreditorGLAccount &= " ) "
                GetSQL_Insert_CreditorGLAccount &= " VALUES "
                GetSQL_Insert_CreditorGLAccount &= " ( "
                GetSQL_Insert_CreditorGLAccount &= "  " & .CreditorID
                GetSQL_Insert_CreditorGLAccount &= ", " & .GLAccountID
                GetSQL_Insert_CreditorGLAccount &= ", " & .GLLocationID
                GetSQL_Insert_CreditorGLAccount &= " ) "
            End With
        Catch ex As Exception
            ' On failure the result is an EXEC LogCriticalError call naming this method, so a
            ' caller that executes the string runs that procedure instead.
            GetSQL_Insert_CreditorGLAccount = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Rewrites all three link columns of the row whose ID equals the object's ID. For example, ID
    ''' 7 ends with "WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_CreditorGLAccount(ByVal typCreditorGLAccount As cls_CreditorGLAccount, _
                                                           ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_CreditorGLAccount = ""
        Try
            With typCreditorGLAccount
                GetSQL_Update_CreditorGLAccount = " UPDATE [CreditorGLAccount] "
                GetSQL_Update_CreditorGLAccount &= " SET "
                GetSQL_Update_CreditorGLAccount &= " [CreditorID] = " & typCreditorGLAccount.CreditorID & ", "
                GetSQL_Update_CreditorGLAccount &= " [GLAccountID] = " & typCreditorGLAccount.GLAccountID & ", "
                GetSQL_Update_CreditorGLAccount &= " [GLLocationID] = " & typCreditorGLAccount.GLLocationID & " "
                GetSQL_Update_CreditorGLAccount &= " WHERE "
                GetSQL_Update_CreditorGLAccount &= " [ID] "
                GetSQL_Update_CreditorGLAccount &= " = " & .ID
            End With
        Catch ex As Exception
            GetSQL_Update_CreditorGLAccount = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' sCondition is appended verbatim after the joins, so it must carry its own WHERE keyword. An
    ''' empty condition selects every link row.
    ''' </summary>
    Public Shared Function GetSQL_CreditorGLAccount(ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal sCondition As String = "") As String

        GetSQL_CreditorGLAccount = ""

        Try
            GetSQL_CreditorGLAccount = " SELECT " & vbNewLine
            GetSQL_CreditorGLAccount &= "  [CreditorGLAccount].[ID] " & vbNewLine
            GetSQL_CreditorGLAccount &= ", [CreditorGLAccount].[CreditorID] " & vbNewLine
            GetSQL_CreditorGLAccount &= ", [CreditorGLAccount].[GLAccountID] " & vbNewLine
            GetSQL_CreditorGLAccount &= ", [CreditorGLAccount].[GLLocationID] " & vbNewLine

            GetSQL_CreditorGLAccount &= ", [FMS_GL_Account].[GL_AccountNo] " & vbNewLine
            ' The fourth argument to GetSQL_MLField is the column name that the DataSet overload
            ' of Populate_CreditorGLAccount later reads.
            GetSQL_CreditorGLAccount &= ", " & typConnection.dbcConnector.GetSQL_MLField("AccountName", "FMS_Account", "FMS_Account_ML", "AccountName") & vbNewLine
            GetSQL_CreditorGLAccount &= ", " & typConnection.dbcConnector.GetSQL_MLField("Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location") & vbNewLine
            GetSQL_CreditorGLAccount &= ", " & typConnection.dbcConnector.GetSQL_MLField("Description", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_LocationName") & vbNewLine

            GetSQL_CreditorGLAccount &= " FROM [CreditorGLAccount] " & vbNewLine
            ' LEFT JOINs keep a link row even when its account or location is missing, and the
            ' text columns then come back NULL.
            GetSQL_CreditorGLAccount &= " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [CreditorGLAccount].[GLAccountID] " & vbNewLine
            GetSQL_CreditorGLAccount &= " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] " & vbNewLine
            ' The language filter sits in the ON clause rather than in a WHERE. A missing
            ' translation therefore yields NULL text instead of dropping the row.
            GetSQL_CreditorGLAccount &= " LEFT JOIN [FMS_Account_ML] ON ([FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            GetSQL_CreditorGLAccount &= " LEFT JOIN [FMS_GL_Location] ON [CreditorGLAccount].[GLLocationID] = [FMS_GL_Location].[ID] " & vbNewLine
            GetSQL_CreditorGLAccount &= " LEFT JOIN [FMS_GL_Location_ML] ON ([FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            GetSQL_CreditorGLAccount &= sCondition & vbNewLine

        Catch ex As Exception
            GetSQL_CreditorGLAccount = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every link row for the creditor, not a single row. SaveCreditorGLAccounts relies on
    ''' this before re-inserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CreditorGLAccount(ByVal lCreditorID As Long, _
                                                       ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_CreditorGLAccount = ""

        Try
            GetSQL_Delete_CreditorGLAccount = " DELETE FROM CreditorGLAccount" & _
                                              " WHERE CreditorID = " & lCreditorID

        Catch ex As Exception
            GetSQL_Delete_CreditorGLAccount = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sSearchClause becomes the SELECT's condition and must include WHERE. Only the first row is
    ''' read, and through the DataView overload, so only the ID fields are filled.
    ''' </summary>
    Public Shared Function GetCreditorGLAccount(ByVal sSearchClause As String, _
                                                ByVal typConnection As clsConnectionVars) As cls_CreditorGLAccount

        GetCreditorGLAccount = New cls_CreditorGLAccount

        Try
            Dim stSQL As String = ""
            stSQL = GetSQL_CreditorGLAccount(typConnection, sSearchClause)
            GetCreditorGLAccount = Populate_CreditorGLAccount(typConnection.dbcConnector.GetDataView(stSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Returns the DataView and, as a side effect, rebuilds typCreditor.CreditorGLAccounts with one
    ''' object per view row.
    ''' </summary>
    Public Shared Function GetCreditorGLAccounts(ByVal typCreditor As cls_Creditor, _
                                             ByVal typConnection As clsConnectionVars) As DataView

        GetCreditorGLAccounts = Nothing

        Try
            Dim stSQL As String = ""
            Dim i As Integer
            Dim typCreditorGLAccount As cls_CreditorGLAccount

            ' ReDim to -1 gives a zero-length array. A failed query therefore leaves the creditor
            ' with no links rather than the previous ones.
            ReDim typCreditor.CreditorGLAccounts(-1)

            stSQL = GetSQL_CreditorGLAccount(typConnection, " WHERE CreditorID = " & typCreditor.ID)

            GetCreditorGLAccounts = typConnection.dbcConnector.GetDataView(stSQL)

            ' A Nothing view means the query failed, so the connector's stored error is reported
            ' and Nothing is returned.
            If (GetCreditorGLAccounts Is Nothing) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            Else
                'Set the table as default for the column formats
                gcmlFunction.SetDefault(GetCreditorGLAccounts.Table.DataSet, "")

                ' The array is sized to the row count. A count of 0 gives ReDim(-1), an empty
                ' array.
                ReDim typCreditor.CreditorGLAccounts(GetCreditorGLAccounts.Count - 1)

                For i = 0 To GetCreditorGLAccounts.Count - 1
                    ' Uses the DataView overload, so the array entries hold only IDs while the
                    ' returned view also carries the text columns.
                    typCreditorGLAccount = Populate_CreditorGLAccount(GetCreditorGLAccounts, typConnection, i)

                    typCreditor.CreditorGLAccounts(i) = typCreditorGLAccount
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Starts from a zero-length array, so on no rows or on an error the caller gets an empty array
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetCreditorGLAccounts(ByVal lCreditorID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As cls_CreditorGLAccount()

        GetCreditorGLAccounts = New cls_CreditorGLAccount() {}
        Try
            Dim stSQL As String = ""
            Dim i As Integer
            Dim typCreditorGLAccount As cls_CreditorGLAccount

            stSQL = GetSQL_CreditorGLAccount(typConnection, " WHERE CreditorID = " & lCreditorID)

            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(stSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet:=dtsDataSet)
                Case TrueFalseErrorType.False
                    With dtsDataSet.Tables(0)
                        ' Preserve has nothing to keep here because the array starts empty. For
                        ' example, 3 rows give indices 0 to 2.
                        ReDim Preserve GetCreditorGLAccounts(.Rows.Count - 1)

                        For i = 0 To .Rows.Count - 1
                            ' Uses the DataSet overload, so each element also carries the account
                            ' and location text.
                            typCreditorGLAccount = Populate_CreditorGLAccount(dtsDataSet, typConnection, i)
                            GetCreditorGLAccounts.SetValue(typCreditorGLAccount, i)
                        Next
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the creditor's whole set of links: one delete for the creditor, then one insert per
    ''' array entry. Each statement goes to its own ExecTransaction call, and this method does not
    ''' undo earlier statements when a later one fails.
    ''' </summary>
    Public Shared Function SaveCreditorGLAccounts(ByVal typCreditor As cls_Creditor, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        SaveCreditorGLAccounts = True
        Try
            Dim i As Integer
            Dim stSQL As String = ""

            stSQL = GetSQL_Delete_CreditorGLAccount(typCreditor.ID, typConnection)

            SaveCreditorGLAccounts = typConnection.dbcConnector.ExecTransaction(stSQL)

            ' If the delete fails, no inserts are attempted.
            If Not (SaveCreditorGLAccounts) Then Return False

            ' An array that is Nothing means the creditor keeps no links after the delete. An
            ' empty array behaves the same way because the loop never runs.
            If typCreditor.CreditorGLAccounts Is Nothing Then Return True

            For i = 0 To typCreditor.CreditorGLAccounts.Length - 1
                ' Stamps the creditor's ID onto each entry before building its insert. This
                ' changes the caller's objects, and the stored CreditorID always matches
                ' typCreditor.ID.
                typCreditor.CreditorGLAccounts(i).CreditorID = typCreditor.ID

                stSQL = GetSQL_Insert_CreditorGLAccount(typCreditor.CreditorGLAccounts(i), _
                                                        typConnection)

                SaveCreditorGLAccounts = typConnection.dbcConnector.ExecTransaction(stSQL)

                ' Stops at the first failed insert, returning False. Entries after it are not
                ' inserted.
                If Not (SaveCreditorGLAccounts) Then Exit For
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
            ' Any exception makes the result False, even if some statements already ran.
            SaveCreditorGLAccounts = False
        End Try
    End Function

End Class
