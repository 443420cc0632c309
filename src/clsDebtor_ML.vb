' Builds SQL text for the per-language table [Debtor_ML] and saves a debtor's language-specific
' text fields into it. Update_Debtor_ML calls IsExist_Debtor_ML, which runs GetSQL_Debtor_ML with
' a WHERE on debtor ID and the handler's current language. Depending on that answer it takes the
' UPDATE or the INSERT builder and runs the string through ExecTransaction. All three builders
' replace their result with an "EXEC LogCriticalError" call when an exception is caught. The
' insert and update builders return an empty string when DebtorNo is empty. Errors are reported
' through chlHandler.Err_Handler.
Imports System.Data.SqlClient

Public Class clsDebtor_ML
#Region "Sync Compatability"
    ''' <summary>
    ''' Builds the INSERT for one language row. Every value, including the numeric ID and language
    ''' ID, goes through Str2SQL. The column list and the VALUES list must stay in the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Debtor_ML(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            With typDebtor
                ' On an empty DebtorNo the error is reported and the empty string is returned, and
                ' Update_Debtor_ML hands that string to ExecTransaction.
                If .DebtorNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DebtorNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sReturn
                End If

                sReturn = " INSERT INTO [Debtor_ML] "
                sReturn &= " ( "
                sReturn &= "  [DebtorNo] "
                sReturn &= ", [DebtorName] "
                sReturn &= ", [PostalContactPerson] "
                sReturn &= ", [OperationalContactPerson] "
                sReturn &= ", [Notes] "
                sReturn &= ", [TaxExempt] "
                sReturn &= ", [UserDef1] "
                sReturn &= ", [UserDef2] "
                sReturn &= ", [UserDef3] "
                sReturn &= ", [UserDef4] "
                sReturn &= ", [CompBranch] "
                ' DebtorID takes the debtor's numeric ID, not DebtorNo, which matches the key used
                ' by the update and existence queries.
                sReturn &= ", [DebtorID] "
                sReturn &= ", [LanguageID] "
                sReturn &= " ) "

                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.DebtorNo)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.DebtorName)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ID)
                ' LanguageID comes from the handler's current language, so the row is tied to
                ' whatever language is active at call time.
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.Language.CurrentLanguageID)
                sReturn &= " ) "

            End With


        Catch ex As Exception
            ' The partial SQL is discarded and replaced with a call naming this method, so a
            ' caller that executes the result runs the logging procedure instead.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function
    ''' <summary>
    ''' Builds the UPDATE for the row keyed by debtor ID and current language. It sets the same text
    ''' columns as the insert, except the two key columns, which appear only in the WHERE clause.
    ''' </summary>
    Public Shared Function GetSQL_Update_Debtor_ML(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            With typDebtor
                If .DebtorNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DebtorNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sReturn
                End If

                sReturn = " UPDATE [Debtor_ML] "
                sReturn &= " SET "
                ' DebtorNo is rewritten as well, so a changed debtor number reaches this row.
                sReturn &= "  [DebtorNo] = " & typConnection.dbcConnector.Str2SQL(.DebtorNo)
                sReturn &= ", [DebtorName] = " & typConnection.dbcConnector.Str2SQL(.DebtorName)
                sReturn &= ", [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sReturn &= ", [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sReturn &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
                sReturn &= ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sReturn &= ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sReturn &= ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sReturn &= ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sReturn &= ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)

                ' The key values are concatenated directly rather than through Str2SQL. For
                ' example, ID 42 and language 1 give " WHERE [DebtorID] = 42 AND   [LanguageID] =
                ' 1".
                sReturn &= " WHERE [DebtorID] = " & .ID
                sReturn &= " AND   [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            End With

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Builds the SELECT. sCondition is appended verbatim after FROM, so it must start with its own
    ''' leading space and keyword (" WHERE ..."), and an empty condition selects every row. [ID] is
    ''' read here but never set by the insert.
    ''' </summary>
    Public Shared Function GetSQL_Debtor_ML(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn = ""
        Try

            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [DebtorNo] "
            sReturn &= ", [DebtorName] "
            sReturn &= ", [PostalContactPerson] "
            sReturn &= ", [OperationalContactPerson] "
            sReturn &= ", [Notes] "
            sReturn &= ", [TaxExempt] "
            sReturn &= ", [UserDef1] "
            sReturn &= ", [UserDef2] "
            sReturn &= ", [UserDef3] "
            sReturn &= ", [UserDef4] "
            sReturn &= ", [CompBranch] "
            sReturn &= ", [DebtorID] "
            sReturn &= ", [LanguageID] "
            sReturn &= " FROM [Debtor_ML] "
            sReturn &= sCondition

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Upserts the current-language row. It returns True only when ExecTransaction reports success;
    ''' any other outcome is reported and gives False.
    ''' </summary>
    Public Shared Function Update_Debtor_ML(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The check uses the same debtor ID and language key as the update's WHERE clause, so
            ' a True here means the UPDATE will find its row.
            If IsExist_Debtor_ML(typDebtor.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQL = GetSQL_Update_Debtor_ML(typDebtor, typConnection)
            Else
                sSQL = GetSQL_Insert_Debtor_ML(typDebtor, typConnection)
            End If

            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                bReturn = True
            Else
                ' On a failed transaction, the connector's stored exception is what gets reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Returns True only when the query returns rows. No rows, a dataset error or a caught
    ''' exception all give False, and in those cases Update_Debtor_ML falls back to the INSERT.
    ''' </summary>
    Public Shared Function IsExist_Debtor_ML(ByVal lDebtorID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Debtor_ML(" WHERE [DebtorID] = " & lDebtorID & " AND [LanguageID] = " & iLanguageID, typConnection)

            Dim typDS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty answers with a three-way value in which True means no rows. The
            ' mapping below is therefore inverted: empty means the row does not exist.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDS)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This is reached only after a caught exception, because every Select branch returns.
        Return False

    End Function

#End Region

End Class
