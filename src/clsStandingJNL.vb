' Builds the data behind standing-journal screens: an empty detail table, a check for duplicate
' journal codes, and SQL that loads a journal's detail lines. GetJournalDetail_Dataview wraps the
' SELECT from GetSQL_FMS_JournalDetail as a derived table and joins location, account, translated
' account name and currency onto it. Each method sends exceptions to the connection's error
' handler and then returns whatever value it had built so far.
Imports ICS_Enums.ParameterEnum
Imports ProjectDBConnector
Imports CentralSystemHandler.SharedFunctions
Imports ManageParameters
Imports SystemPublicInterface
Imports CommonLibrary.CommonFunctions

Public Class clsStandingJNL

#Region " GetDataView "

    ''' <summary>
    ''' Every column added here also appears in the GetJournalDetail_Dataview result, so an empty
    ''' view has the same columns as a loaded one.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As clsConnectionVars) As DataView
        Dim dvAnswer As DataView
        dvAnswer = New DataView(New DataTable("Table"))

        Try
            With dvAnswer.Table.Columns
                .Add("GL_Location", GetType(String))
                .Add("GL_AcctNo", GetType(String))
                .Add("GL_AcctName", GetType(String))
                .Add("Description", GetType(String))
                .Add("Amount", GetType(Decimal))
                .Add("Debit", GetType(Decimal))
                .Add("Credit", GetType(Decimal))
                .Add("GL_LocationID", GetType(Long))
                .Add("GL_AccountID", GetType(Long))
                .Add("LocalAmount", GetType(Decimal))
                .Add("CurrencyID", GetType(Long))
                .Add("CurrencyCode", GetType(String))
                .Add("ExchangeRate", GetType(Decimal))
            End With

            ' Adding the table gives it an owning DataSet; the DataSet itself is not returned.
            Dim dsAnswer As New DataSet
            dsAnswer.Tables.Add(dvAnswer.Table)

        Catch ex As Exception
            ' If an Add fails, the view is still returned with only the columns added before the
            ' failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvAnswer

    End Function

#End Region

    ''' <summary>
    ''' Pass the current record's ID as lExceptID when editing so that record does not count as a
    ''' duplicate; the default 0 checks against all headers.
    ''' </summary>
    Public Shared Function IsExist_FMS_StandingJournal(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False

        Try
            ' The code is quoted with Str2SQL, while lExceptID is a Long and is appended as a bare
            ' number.
            With clsStandingJNLHeader.GetFMS_StandingJNLHeader(" WHERE [StandingJNLCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)
                If .ID > 0 Then bIsExist = True

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsExist

    End Function

    Public Shared Function GetJournalDetail_Dataview(ByVal lJournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As DataView

        Dim dvAnswer As New DataView()

        Try
            Dim sSQL As String = ""
            ' The company's operating currency is the fallback currency for detail lines that
            ' store CurrencyID 0.
            Dim lBaseCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
            Dim sCURRENCY_TYPE As String = clsParamVar.GetValue(typConnection, "CURRENCY_TYPE", ReturnTypes.ID, lBaseCurrencyID, ReturnTypes.ID, False, False)

            ' Get data from FMS_StandingJNLDetail table first
            sSQL = " SELECT " & vbCrLf
            sSQL &= " JD.* " & vbCrLf
            ' Get proper account information from FMS_GL_Location
            sSQL &= " ,GL_LOC.Code AS [GL_Location]" & vbCrLf
            ' Get proper account information from FMS_GL_Account (with multilanguage)
            sSQL &= " ,GL_ACC.GL_AccountNo AS [GL_AcctNo] " & vbCrLf
            sSQL &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "ACC", "ACC_ML", "GL_AcctName") & vbCrLf
            ' The sign of Amount picks the side, and a zero ExchangeRate is treated as 1. For
            ' example, Amount -250 with rate 2 gives Credit 125, Debit 0 and LocalAmount -125.
            sSQL &= " ,CASE WHEN JD.Amount > 0 THEN ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Debit] " & vbCrLf
            sSQL &= " ,CASE WHEN JD.Amount < 0 THEN ROUND((JD.Amount * -1) / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Credit] " & vbCrLf
            sSQL &= " , ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) AS LocalAmount " & vbCrLf
            '2014.06.04 DataType issue
            sSQL &= ", CASE WHEN [JD].CurrencyID = 0 THEN " & lBaseCurrencyID & " ELSE [JD].[CurrencyID] END AS CurrencyID "
            sSQL &= ", CASE WHEN [JD].ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END AS ExchangeRate "
            ' The Param join uses the stored CurrencyID, so when no Param row matches it, the base
            ' currency code from CURRENCY_TYPE is used.
            sSQL &= ", ISNULL([P_Currency].Code, " & typConnection.dbcConnector.Str2SQL(sCURRENCY_TYPE) & ") AS CurrencyCode "
            sSQL &= " FROM " & vbCrLf
            sSQL &= " ( " & vbCrLf
            sSQL &= GetSQL_FMS_JournalDetail(typConnection, " WHERE [JournalHeaderID] = " & lJournalHeaderID) & vbCrLf
            sSQL &= " ) AS [JD] " & vbCrLf
            sSQL &= " LEFT JOIN [FMS_GL_Location] AS [GL_LOC] ON JD.GL_LocationID = GL_LOC.ID " & vbCrLf
            sSQL &= " LEFT JOIN [FMS_GL_Account] AS [GL_ACC] ON JD.GL_AccountID = GL_ACC.ID " & vbCrLf
            sSQL &= " LEFT JOIN [FMS_Account] AS [ACC] ON GL_ACC.AccountID = ACC.ID " & vbCrLf
            ' The language filter sits in the ON clause, so accounts without a translation still
            ' return their rows.
            sSQL &= " LEFT JOIN [FMS_Account_ML] AS [ACC_ML] ON ( ACC.ID = ACC_ML.FMS_AccountID AND [LanguageID] = " & sysInfo.CurrentLanguageID & ")" & vbCrLf
            sSQL &= " LEFT JOIN [Param] AS [P_Currency] ON [P_Currency].[ID] = [JD].CurrencyID "

            ' If building or running the query throws, the empty DataView created above is
            ' returned.
            dvAnswer = typConnection.dbcConnector.GetDataView(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvAnswer

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim, so it must include its own WHERE keyword.
    ''' </summary>
    Public Shared Function GetSQL_FMS_JournalDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [JournalHeaderID] "
            sSQL &= ", [JournalLineNo] "
            sSQL &= ", [GL_LocationID] "
            sSQL &= ", [GL_AccountID] "
            sSQL &= ", [Amount] "
            sSQL &= ", [Description] "
            sSQL &= ", [CurrencyID] "
            sSQL &= ", [ExchangeRate] "
            sSQL &= " FROM [FMS_StandingJNLDetail] "
            sSQL &= sCondition

        Catch ex As Exception
            ' On failure the caller receives this EXEC statement instead of the SELECT, and the
            ' caller embeds it as it stands.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

End Class
