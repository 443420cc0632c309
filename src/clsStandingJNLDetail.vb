''' <summary>
''' Moves standing journal detail lines between the FMS_StandingJNLDetail table and
''' cls_FMS_StandingJNLDetail objects, using shared functions that take the caller's
''' clsConnectionVars. The GetSQL_ functions only build statement text by concatenation. InsertFMS_
''' and UpdateFMS_ pass that text to dbcConnector.ExecSQL, while the Get functions run
''' GetSQL_FMS_StandingJNLDetail through GetDataSet and hand rows to Populate_FMS_StandingJNLDetail.
''' GetSQL_SaveStandingStandingJNLDetailFromDistribution builds a single INSERT...SELECT that turns
''' summed FMS_DistributionDetail rows into numbered lines, and GetStandingJNLDetail_Dataview adds
''' display columns for one header's lines. Every function routes exceptions to
''' chlHandler.Err_Handler and returns a fallback value instead of throwing.
''' </summary>
Public Class clsStandingJNLDetail
    Public Shared Function Populate_FMS_StandingJNLDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_StandingJNLDetail
        Dim res As New cls_FMS_StandingJNLDetail

        Try
            ' DatasetIsEmpty gives three outcomes. On True nothing is copied, so the caller gets a
            ' new object with default field values rather than Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    Dim objRow As DataRow
                    ' lRow selects which row of the first table is copied and defaults to 0. An
                    ' index past the last row raises an exception, which is caught below and
                    ' leaves res unfilled.
                    objRow = dtsDataset.Tables(0).Rows(lRow)
                    ' Fields are copied in order. If a later cast fails, the fields already set
                    ' stay set, and the partly filled object is still returned.
                    res.ID = objRow.Item("ID")
                    res.JournalHeaderID = objRow.Item("JournalHeaderID")
                    res.JournalLineNo = objRow.Item("JournalLineNo")
                    res.GL_LocationID = objRow.Item("GL_LocationID")
                    res.GL_AccountID = objRow.Item("GL_AccountID")
                    res.Amount = objRow.Item("Amount")
                    ' Only Description goes through ToString, so a DBNull there becomes an empty
                    ' string. The other columns are assigned directly, and a DBNull in any of them
                    ' raises a conversion exception that the Catch handles.
                    res.Description = objRow.Item("Description").ToString
                    res.CurrencyID = objRow.Item("CurrencyID")
                    res.ExchangeRate = objRow.Item("ExchangeRate")
                    objRow = Nothing
            ' On Error the connector's stored exception is reported, not a new one, and res keeps
            ' its default values.
            Case DBConnector.TrueFalseErrorType.Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return res
    End Function
    Public Shared Function UpdateFMS_StandingJNLDetail(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_FMS_StandingJNLDetail(typFMS_StandingJNLDetail, typConnection)
            ' ExecSQL's Boolean is the only success signal. On False the connector's last
            ' exception is reported and False is returned.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bRes = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (bRes)
    End Function
    Public Shared Function InsertFMS_StandingJNLDetail(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean = False

        Try

            Dim sSQL As String = ""

            ' Same flow as UpdateFMS_StandingJNLDetail. The statement leaves out ID, so the new
            ' row's ID is not put back into typFMS_StandingJNLDetail.
            sSQL = GetSQL_Insert_FMS_StandingJNLDetail(typFMS_StandingJNLDetail, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bRes = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (bRes)
    End Function
    ''' <summary>
    ''' Returns SQL text for the next JournalLineNo, not the number itself. The result is scoped to
    ''' one header by the WHERE condition passed to clsCommonFunctions.GetSQL_GetNextNumber. On
    ''' failure it returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_JournalLineNo(ByVal lJournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim sCondition As String = ""
            sCondition = " WHERE [JournalHeaderID] = " & lJournalHeaderID
            ' The condition already includes its leading WHERE, so it is passed in ready to be
            ' appended.
            sSQL = clsCommonFunctions.GetSQL_GetNextNumber("FMS_StandingJNLDetail", "JournalLineNo", typConnection, sCondition)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function

    ''' <summary>
    ''' Builds, but does not run, one statement that copies one header's distribution lines into
    ''' FMS_StandingJNLDetail under the same JournalHeaderID, one row per distinct group.
    ''' </summary>
    Public Shared Function GetSQL_SaveStandingStandingJNLDetailFromDistribution(ByVal lJournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " INSERT INTO " & vbCrLf
            sSQL &= " [FMS_StandingJNLDetail] " & vbCrLf
            sSQL &= " ( " & vbCrLf
            sSQL &= "  [JournalHeaderID] " & vbCrLf
            sSQL &= ", [JournalLineNo] " & vbCrLf
            ' INSERT...SELECT matches columns by position. These six columns must stay in the same
            ' order as the inner SELECT's columns, which are expanded by the * below:
            ' GL_LocationID, GL_AccountID, Description, Amount, CurrencyID, ExchangeRate.
            sSQL &= ", [GL_LocationID] " & vbCrLf
            sSQL &= ", [GL_AccountID] " & vbCrLf
            sSQL &= ", [Description] " & vbCrLf
            sSQL &= ", [Amount] " & vbCrLf
            sSQL &= " ,[CurrencyID] " & vbCrLf
            sSQL &= ", [ExchangeRate] " & vbCrLf
            sSQL &= " ) " & vbCrLf
            sSQL &= " SELECT " & vbCrLf
            ' The header ID is written as a literal number and fills JournalHeaderID.
            sSQL &= "   " & lJournalHeaderID & vbCrLf
            ' The next line number is embedded as SQL text and is worked out when the statement
            ' runs, not when it is built. It is worked out once for all rows, so each row adds its
            ' position to it.
            sSQL &= "   , (" & GetSQL_JournalLineNo(lJournalHeaderID, typConnection) & ") + ROW_NUMBER() OVER (ORDER BY [GL_AccountID], [GL_LocationID]) - 1 AS [LineNumber] " & vbCrLf
            sSQL &= "   , * " & vbCrLf
            sSQL &= "   FROM " & vbCrLf
            sSQL &= "   (" & vbCrLf
            sSQL &= "       SELECT " & vbCrLf
            sSQL &= "           DD.[GL_LocationID] " & vbCrLf
            sSQL &= "           , DD.[GL_AccountID] " & vbCrLf
            sSQL &= "           , JH.JournalDescription AS [Description] " & vbCrLf
            ' Distribution lines with the same account, location, currency, rate and description
            ' are merged. For example, amounts 100 and -30 on one account and location produce a
            ' single line of 70.
            sSQL &= "           , SUM(DD.[Amount]) As [Amount] " & vbCrLf
            sSQL &= "           , DD.[CurrencyID] " & vbCrLf
            sSQL &= "           , DD.[ExchangeRate]  " & vbCrLf
            sSQL &= "       FROM " & vbCrLf
            sSQL &= "           [FMS_DistributionDetail] AS [DD] " & vbCrLf
            ' LEFT JOIN keeps distribution rows whose header is missing, and those rows get a NULL
            ' Description.
            sSQL &= "           LEFT JOIN " & vbCrLf
            sSQL &= "           [FMS_JournalHeader] AS [JH]" & vbCrLf
            sSQL &= "           ON JH.ID = DD.JournalHeaderID " & vbCrLf
            sSQL &= "       WHERE " & vbCrLf
            sSQL &= "           DD.[JournalHeaderID] = " & lJournalHeaderID & vbCrLf
            sSQL &= "       GROUP BY " & vbCrLf
            sSQL &= "           DD.[GL_AccountID], DD.[GL_LocationID], JH.JournalDescription, DD.ExchangeRate, DD.CurrencyID " & vbCrLf
            sSQL &= "   ) AS [MainTable]" & vbCrLf

        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError naming this function, so
            ' a caller that runs the result logs the failure instead of running a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function
    ''' <summary>
    ''' Builds the INSERT text only. The ID is not written, so the database must supply it.
    ''' Description goes through Str2SQL, while numeric fields are concatenated as they stand,
    ''' Amount and ExchangeRate in the invariant culture.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_StandingJNLDetail(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_StandingJNLDetail
                sSQL = " INSERT INTO [FMS_StandingJNLDetail] "
                sSQL &= " ( "
                sSQL &= "  [JournalHeaderID] "
                sSQL &= ", [JournalLineNo] "
                sSQL &= ", [GL_LocationID] "
                sSQL &= ", [GL_AccountID] "
                sSQL &= ", [Amount] "
                sSQL &= ", [Description] "
                sSQL &= ", [CurrencyID] "
                sSQL &= ", [ExchangeRate] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .JournalHeaderID
                sSQL &= ", " & .JournalLineNo
                sSQL &= ", " & .GL_LocationID
                sSQL &= ", " & .GL_AccountID
                sSQL &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .CurrencyID
                sSQL &= ", " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function
    ''' <summary>
    ''' Overwrites every column except ID with the object's values, including JournalHeaderID and
    ''' JournalLineNo. Only the row whose ID matches is changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_StandingJNLDetail(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_StandingJNLDetail
                sSQL = " UPDATE [FMS_StandingJNLDetail] "
                sSQL &= " SET "
                sSQL &= "  [JournalHeaderID] = " & .JournalHeaderID
                sSQL &= ", [JournalLineNo] = " & .JournalLineNo
                sSQL &= ", [GL_LocationID] = " & .GL_LocationID
                sSQL &= ", [GL_AccountID] = " & .GL_AccountID
                sSQL &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [ExchangeRate] = " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' .ID is appended as it stands. An ID with no matching row makes the statement
                ' affect no rows.
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function
    ''' <summary>
    ''' Same as GetSQL_Update_FMS_StandingJNLDetail except that Description is not written, so the
    ''' stored description is kept.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_StandingJNLDetail_NonML(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_StandingJNLDetail
                sSQL = " UPDATE [FMS_StandingJNLDetail] "
                sSQL &= " SET "
                sSQL &= "  [JournalHeaderID] = " & .JournalHeaderID
                sSQL &= ", [JournalLineNo] = " & .JournalLineNo
                sSQL &= ", [GL_LocationID] = " & .GL_LocationID
                sSQL &= ", [GL_AccountID] = " & .GL_AccountID
                sSQL &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [ExchangeRate] = " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function
    ''' <summary>
    ''' Deletes a single line by its ID. The overload below removes every line of a header.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_StandingJNLDetail(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_StandingJNLDetail] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_StandingJNLDetail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function
    ''' <summary>
    ''' Clears all detail lines under one JournalHeaderID, for example before they are rebuilt from
    ''' distribution.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_StandingJNLDetail(ByVal lJournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_StandingJNLDetail] "
            sSQL &= " WHERE "
            sSQL &= " [JournalHeaderID] = " & lJournalHeaderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must start with a space and its own
    ''' keyword, such as " WHERE ...". When it is empty, every row is selected. The column list
    ''' matches the names Populate_FMS_StandingJNLDetail reads.
    ''' </summary>
    Public Shared Function GetSQL_FMS_StandingJNLDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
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
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)
    End Function
    Public Shared Function GetFMS_StandingJNLDetail(ByVal lFMS_StandingJNLDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_StandingJNLDetail
        Dim objRes As New cls_FMS_StandingJNLDetail

        Try
            ' Delegates to the string overload, which fills the object from the first row found,
            ' or returns default values when there is no match.
            objRes = GetFMS_StandingJNLDetail(" WHERE [ID] = " & lFMS_StandingJNLDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (objRes)
    End Function
    ''' <summary>
    ''' Despite the plural name, it filters on ID, not on JournalHeaderID, and returns every
    ''' matching row as an array.
    ''' </summary>
    Public Shared Function GetStandingJNLDetail(ByVal lFMS_StandingJNLDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_StandingJNLDetail()
        ' The upper bound -1 makes a zero-length array, so a query with no result, or a failed
        ' query, yields an empty array rather than Nothing.
        Dim objRes(-1) As cls_FMS_StandingJNLDetail

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_StandingJNLDetail(typConnection, " WHERE [ID] = " & lFMS_StandingJNLDetailID)

            Dim sdsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim i As Integer
            Select Case typConnection.dbcConnector.DatasetIsEmpty(sdsData)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    For i = 0 To sdsData.Tables(0).Rows.Count - 1
                        ' The array grows by one slot per row. Populate re-checks emptiness each
                        ' time and copies row i.
                        ReDim Preserve objRes(i)
                        objRes(i) = Populate_FMS_StandingJNLDetail(sdsData, typConnection, i)
                    Next
            Case DBConnector.TrueFalseErrorType.Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (objRes)
    End Function
    Public Shared Function GetStandingJNLDetail_Dataview(ByVal lJournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim dvDataView As New DataView

        Try
            Dim sSQL As String = ""
            Dim lOperCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
            Dim sCurrencycode As String = clsParamVar.GetValue(typConnection, "CURRENCY_TYPE", ManageParameters.ReturnTypes.ID, lOperCurrencyID, ManageParameters.ReturnTypes.Code, False, False)

            sSQL = " SELECT " & vbCrLf
            sSQL &= " JD.* " & vbCrLf
            sSQL &= " ,GL_LOC.Code AS [GL_Location]" & vbCrLf
            sSQL &= " ,GL_ACC.GL_AccountNo AS [GL_AcctNo] " & vbCrLf
            ' Adds the account name column built by clsCommonFunctions.GetSQL_MLField from the ACC
            ' and ACC_ML aliases, named GL_AcctName.
            sSQL &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "ACC", "ACC_ML", "GL_AcctName") & vbCrLf
            ' Positive amounts become Debit in local terms, and a rate of 0 is treated as 1. For
            ' example, Amount 150 at rate 1.5 gives Debit 100 and Credit 0.
            sSQL &= " ,CASE WHEN JD.Amount > 0 THEN ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Debit] " & vbCrLf
            ' Negative amounts are flipped to positive as Credit. For example, Amount -150 at rate
            ' 1.5 gives Credit 100 and Debit 0. An Amount of 0 yields 0 in both columns.
            sSQL &= " ,CASE WHEN JD.Amount < 0 THEN ROUND((JD.Amount * -1) / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Credit] " & vbCrLf
            ' These three constant columns give the view the same BAS and taxable fields other
            ' journal views expose, with neutral values.
            sSQL &= " , 0 AS BASCategoryID " & vbCrLf
            sSQL &= " , '' AS BASCategoryCode " & vbCrLf
            sSQL &= " , 0 AS TaxableFlag " & vbCrLf
            ' LocalAmount keeps the sign, so it equals Debit minus Credit up to rounding. For
            ' example, -150 at rate 1.5 gives -100.
            sSQL &= " , ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) AS LocalAmount " & vbCrLf
            ' These aliases reuse the names CurrencyID and ExchangeRate, and they sit beside the
            ' raw JD.* columns of the same name.
            sSQL += ", CASE WHEN [JD].CurrencyID = 0 THEN " & lOperCurrencyID & " ELSE [JD].[CurrencyID] END AS CurrencyID "
            sSQL += ", CASE WHEN [JD].ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END AS ExchangeRate "
            sSQL += ", ISNULL([P_Currency].Code, " & typConnection.dbcConnector.Str2SQL(sCurrencycode) & ") AS CurrencyCode "
            sSQL &= " FROM " & vbCrLf
            sSQL &= " ( " & vbCrLf
            ' The plain detail SELECT is reused as the derived table JD, already filtered to this
            ' header.
            sSQL &= GetSQL_FMS_StandingJNLDetail(typConnection, " WHERE [JournalHeaderID] = " & lJournalHeaderID) & vbCrLf
            sSQL &= " ) AS [JD] " & vbCrLf
            sSQL &= " LEFT JOIN [FMS_GL_Location] AS [GL_LOC] ON JD.GL_LocationID = GL_LOC.ID " & vbCrLf
            sSQL &= " LEFT JOIN [FMS_GL_Account] AS [GL_ACC] ON JD.GL_AccountID = GL_ACC.ID " & vbCrLf
            sSQL &= " LEFT JOIN [FMS_Account] AS [ACC] ON GL_ACC.AccountID = ACC.ID " & vbCrLf
            ' The language test is in the ON clause, so accounts with no translation in the
            ' current language still appear, with NULL ACC_ML columns.
            sSQL &= " LEFT JOIN [FMS_Account_ML] AS [ACC_ML] ON (" & _
                    " ACC.ID = ACC_ML.FMS_AccountID" & _
                    " AND [LanguageID] = " & sysInfo.CurrentLanguageID & _
                    ")" & vbCrLf
            ' This joins on the raw JD.CurrencyID. A line stored with 0 is matched against Param
            ' ID 0, and when nothing matches, the ISNULL above supplies the operating currency
            ' code.
            sSQL += " LEFT JOIN [Param] AS [P_Currency] ON [P_Currency].[ID] = [JD].CurrencyID "

            ' If anything above throws, the empty DataView created at the start is returned
            ' instead.
            dvDataView = typConnection.dbcConnector.GetDataView(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (dvDataView)
    End Function
    ''' <summary>
    ''' sSearchClause is passed straight into the SELECT text and must carry its own WHERE. Only the
    ''' first returned row is used, because Populate is called with its default row index of 0.
    ''' </summary>
    Public Shared Function GetFMS_StandingJNLDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_StandingJNLDetail
        Dim objRes As New cls_FMS_StandingJNLDetail

        Try
            Dim sdsData As DataSet
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_StandingJNLDetail(typConnection, sSearchClause)

            sdsData = typConnection.dbcConnector.GetDataSet(sSQL)
            objRes = Populate_FMS_StandingJNLDetail(sdsData, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (objRes)
    End Function
End Class
