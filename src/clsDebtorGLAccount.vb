' Moves debtor general-ledger account links between the DebtorGLAccount table and
' cls_DebtorGLAccount objects. SQL text builders produce the SELECT, INSERT, UPDATE and DELETE
' statements. The Populate overloads copy one row of a DataView or DataSet into a new object. The
' Get methods chain a builder, a fetch through typConnection.dbcConnector and a Populate call.
' SaveDebtorGLAccounts replaces a debtor's links by deleting all of its rows and then inserting
' each entry of its DebtorGLAccounts array, so the delete must run first. Every method catches
' exceptions and reports them through typConnection.chlHandler.Err_Handler rather than letting
' them propagate.
Imports System.Windows.Forms
Imports CentralHandlerLibrary
Imports System.Data.SqlClient
Imports icsSync

Public Class clsDebtorGLAccount


    ''' <summary>
    ''' Copies only the four key columns of row lRow into a new object, so the underscore display
    ''' fields stay empty strings, unlike in the DataSet overload. A Nothing view is reported with
    ''' the connector's stored error exception and an empty view returns the blank object. An lRow
    ''' past the end of the view throws into the catch, which also returns the object as far as it
    ''' was filled.
    ''' </summary>
    Public Shared Function Populate_DebtorGLAccount(ByVal dtvDataView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DebtorGLAccount

        Dim typDebtorGLAccount As New cls_DebtorGLAccount

        Try
            If dtvDataView Is Nothing Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Else

                If dtvDataView.Count > 0 Then

                    ' lRow is used directly as the view index, so it must lie between 0 and Count
                    ' - 1; a DBNull in any of these columns cannot convert to Long and also ends
                    ' in the catch.
                    With dtvDataView.Item(lRow)

                        typDebtorGLAccount.ID = .Item("ID")
                        typDebtorGLAccount.DebtorID = .Item("DebtorID")
                        typDebtorGLAccount.GLAccountID = .Item("GLAccountID")
                        typDebtorGLAccount.GLLocationID = .Item("GLLocationID")

                    End With

                End If

            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorGLAccount

    End Function


    ''' <summary>
    ''' Reads row lRow of the first table, so the DataSet must come from the query
    ''' GetSQL_DebtorGLAccount builds, which supplies the joined columns read here. The emptiness
    ''' test picks the path: Error reports the connector's stored exception, True (no rows) returns
    ''' a blank object, and False reads the row.
    ''' </summary>
    Public Shared Function Populate_DebtorGLAccount(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DebtorGLAccount

        Dim typDebtorGLAccount As New cls_DebtorGLAccount

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows.Item(lRow)

                        typDebtorGLAccount.ID = .Item("ID")
                        typDebtorGLAccount.DebtorID = .Item("DebtorID")
                        typDebtorGLAccount.GLAccountID = .Item("GLAccountID")
                        typDebtorGLAccount.GLLocationID = .Item("GLLocationID")
                        ' ToString turns the DBNull left by an unmatched LEFT JOIN into an empty
                        ' string, so a missing account or location gives blank text instead of an
                        ' exception.
                        typDebtorGLAccount._GLAccount = .Item("GL_AccountNo").ToString
                        typDebtorGLAccount._GLAccountName = .Item("AccountName").ToString
                        typDebtorGLAccount._GLLocation = .Item("GL_Location").ToString
                        typDebtorGLAccount._GLLocationName = .Item("GL_LocationName").ToString

                    End With

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorGLAccount

    End Function


    ''' <summary>
    ''' Runs the INSERT text in a single ExecSQL call and returns True only when the connector
    ''' reports success; a failed execution is reported with the connector's stored exception. The
    ''' object's ID is not part of the column list, so its value is ignored.
    ''' </summary>
    Public Shared Function InsertDebtorGLAccount(ByVal typDebtorGLAccount As cls_DebtorGLAccount, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_DebtorGLAccount(typDebtorGLAccount, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Concatenates the three Long values as numeric literals, e.g. DebtorID 12, GLAccountID 5,
    ''' GLLocationID 3 give VALUES ( 12, 5, 3 ). On an exception the returned text becomes an EXEC
    ''' LogCriticalError call naming this method, so a caller that executes the result still runs a
    ''' statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DebtorGLAccount(ByVal typDebtorGLAccount As cls_DebtorGLAccount, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDebtorGLAccount

                sSQL = " INSERT INTO [DebtorGLAccount] "

                sSQL += " ( "

                sSQL += "  [DebtorID] "
                sSQL += ", [GLAccountID] "
                sSQL += ", [GLLocationID] "

                sSQL += " ) "

                sSQL += " VALUES "

                sSQL += " ( "

                sSQL += "  " & .DebtorID
                sSQL += ", " & .GLAccountID
                sSQL += ", " & .GLLocationID

                sSQL += " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Rewrites all three link columns of the row whose ID equals the object's ID, e.g. ID 7 with
    ''' DebtorID 12, GLAccountID 5 and GLLocationID 3 gives SET [DebtorID] = 12, [GLAccountID] = 5,
    ''' [GLLocationID] = 3 WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_DebtorGLAccount(ByVal typDebtorGLAccount As cls_DebtorGLAccount, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDebtorGLAccount

                sSQL = " UPDATE [DebtorGLAccount] "

                sSQL += " SET "

                sSQL += " [DebtorID] = " & .DebtorID & ", "
                sSQL += " [GLAccountID] = " & .GLAccountID & ", "
                sSQL += " [GLLocationID] = " & .GLLocationID & " "

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Builds the shared SELECT that joins each link to its GL account number, its account name,
    ''' and its location code and description. The fourth argument of each GetSQL_MLField call
    ''' matches a column that the DataSet overload of Populate reads (AccountName, GL_Location,
    ''' GL_LocationName). LEFT JOINs keep a link row even when its account or location is missing.
    ''' </summary>
    Public Shared Function GetSQL_DebtorGLAccount(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT " & vbNewLine
            sSQL += "  [DebtorGLAccount].[ID] " & vbNewLine
            sSQL += ", [DebtorGLAccount].[DebtorID] " & vbNewLine
            sSQL += ", [DebtorGLAccount].[GLAccountID] " & vbNewLine
            sSQL += ", [DebtorGLAccount].[GLLocationID] " & vbNewLine
            sSQL += ", [FMS_GL_Account].[GL_AccountNo] " & vbNewLine
            sSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("AccountName", "FMS_Account", "FMS_Account_ML", "AccountName") & vbNewLine
            sSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location") & vbNewLine
            sSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("Description", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_LocationName") & vbNewLine

            sSQL += " FROM [DebtorGLAccount] " & vbNewLine

            sSQL += " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [DebtorGLAccount].[GLAccountID] " & vbNewLine
            sSQL += " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] " & vbNewLine
            ' The language test sits in the ON clause rather than in a WHERE, so a link with no
            ' text in the current language still comes back, with NULL text columns.
            sSQL += " LEFT JOIN [FMS_Account_ML] ON ([FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            sSQL += " LEFT JOIN [FMS_GL_Location] ON [DebtorGLAccount].[GLLocationID] = [FMS_GL_Location].[ID] " & vbNewLine
            sSQL += " LEFT JOIN [FMS_GL_Location_ML] ON ([FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine

            ' Appended verbatim after the joins, so callers pass the whole clause including the
            ' keyword, e.g. " WHERE DebtorID = 12"; the empty default returns every link.
            sSQL += sCondition & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Removes every link of one debtor rather than one row by ID; SaveDebtorGLAccounts clears the
    ''' debtor this way before re-inserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DebtorGLAccount(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE FROM DebtorGLAccount WHERE DebtorID = " & lDebtorID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Returns only the first matching row, read through the DataView overload, so the display
    ''' fields stay empty; no match gives a blank object whose ID is 0.
    ''' </summary>
    Public Shared Function GetDebtorGLAccount(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DebtorGLAccount

        Dim typDebtorGLAccount As New cls_DebtorGLAccount

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_DebtorGLAccount(typConnection, sSearchClause)

            typDebtorGLAccount = Populate_DebtorGLAccount(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorGLAccount

    End Function


    ''' <summary>
    ''' Fills typDebtor.DebtorGLAccounts with one object per row and also returns the DataView
    ''' itself. The objects come from the DataView overload, so their display fields stay empty even
    ''' though the query selects those columns.
    ''' </summary>
    Public Shared Function GetDebtorGLAccounts(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars) As DataView

        Dim dtvView As DataView = Nothing

        Try

            Dim sSQL As String = ""

            ' Reset first, so a failed query leaves the debtor with an empty array rather than the
            ' links from an earlier load.
            typDebtor.DebtorGLAccounts = {}

            sSQL = GetSQL_DebtorGLAccount(typConnection, " WHERE DebtorID = " & typDebtor.ID)

            dtvView = typConnection.dbcConnector.GetDataView(sSQL)

            If dtvView Is Nothing Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Exit Function skips the Return below and yields the function's default value,
                ' Nothing.
                Exit Function

            Else

                Call gcmlFunction.SetDefault(dtvView.Table.DataSet, "")

                ' Sizes the array to the row count, e.g. 3 rows give indexes 0 to 2, and each
                ' element is filled from the view row with the same index; 0 rows give ReDim to
                ' -1, an empty array.
                ReDim typDebtor.DebtorGLAccounts(dtvView.Count - 1)

                For i As Integer = 0 To dtvView.Count - 1

                    Dim typDebtorGLAccount As cls_DebtorGLAccount = Populate_DebtorGLAccount(dtvView, typConnection, i)
                    typDebtor.DebtorGLAccounts(i) = typDebtorGLAccount

                Next

            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvView

    End Function


    ''' <summary>
    ''' Returns a new array of one debtor's links without touching any cls_Debtor. It uses the
    ''' DataSet overload of Populate, so the account and location display fields are filled. An
    ''' empty result or a query error returns the initial empty array.
    ''' </summary>
    Public Shared Function GetDebtorGLAccounts(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As cls_DebtorGLAccount()

        Dim typDebtorGLAccount() As cls_DebtorGLAccount = {}

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_DebtorGLAccount(typConnection, " WHERE DebtorID = " & lDebtorID)

            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)

                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False

                    Dim dtTable As DataTable = dtsDataSet.Tables(0)

                    ' The array is still empty here, so this only sets its length to Rows.Count.
                    ReDim Preserve typDebtorGLAccount(dtTable.Rows.Count - 1)

                    For i As Integer = 0 To dtTable.Rows.Count - 1

                        typDebtorGLAccount(i) = Populate_DebtorGLAccount(dtsDataSet, typConnection, i)

                    Next

                    dtTable = Nothing

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorGLAccount

    End Function


    ''' <summary>
    ''' Replaces the stored links of typDebtor with its in-memory array by first deleting all of the
    ''' debtor's rows and then running one INSERT per element. Each statement goes through its own
    ''' ExecTransaction call, and the loop stops with False at the first failed insert.
    ''' </summary>
    Public Shared Function SaveDebtorGLAccounts(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = True

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_DebtorGLAccount(typDebtor.ID, typConnection)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult = False Then
                Return False
            End If

            ' A Nothing array means the debtor has no links, so clearing the rows alone counts as
            ' success.
            If typDebtor.DebtorGLAccounts Is Nothing Then
                Return True
            End If

            For i As Integer = 0 To typDebtor.DebtorGLAccounts.Length - 1

                ' Any DebtorID an element already carried is overwritten, so every inserted row
                ' belongs to typDebtor.
                typDebtor.DebtorGLAccounts(i).DebtorID = typDebtor.ID

                sSQL = GetSQL_Insert_DebtorGLAccount(typDebtor.DebtorGLAccounts(i), typConnection)

                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bResult = False Then
                    Exit For
                End If

            Next

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception marks the save as failed, even if some statements had already run.
            bResult = False
        End Try

        Return bResult

    End Function

End Class
