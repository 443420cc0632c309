' Builds and runs SQL for the FMS_JournalDetail table and maps its rows onto cls_FMS_JournalDetail
' objects. The GetSQL_ functions only compose statement text. The Insert and Update functions pass
' that text to dbcConnector.ExecSQL, and the Get functions pass SELECT text to GetDataSet or
' GetDataView, then use Populate_FMS_JournalDetail to copy a row into an object. Every public
' member takes a clsConnectionVars, which supplies the connector and chlHandler. Failures go to
' chlHandler.Err_Handler instead of being thrown, so callers get False, a blank object, an empty
' array, or a LogCriticalError call in place of the statement.
Imports DBCustomConnector
Imports DBConnector
Imports CentralHandlerLibrary
Imports ManageParameters
Imports icsSync.clsSync
Imports CommonLibrary
''' <summary>
''' All members are Shared and the class has no fields, so calls need no instance and share only
''' what the passed connection object carries.
''' </summary>
Public Class clsJournalDetail

#Region "FMS_JournalDetail"
    ''' <summary>
    ''' Copies row lRow of the first table into a new object. It returns a blank object when the
    ''' dataset reports empty or an error, and a partly filled one if a conversion fails midway,
    ''' because fields set before the failure keep their values.
    ''' </summary>
    Public Shared Function Populate_FMS_JournalDetail(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_JournalDetail
        Dim typFMS_JournalDetail As New cls_FMS_JournalDetail
        Try

            ' DatasetIsEmpty returns a three-way result. Error is reported, False means rows exist
            ' and are read, and True falls to Case Else.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'populate chlHandler with error stuff
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' lRow is a Long but DataRowCollection indexes by Integer, hence CInt. An
                    ' index past the last row throws and is caught below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' CLng, CDec and CDbl throw on DBNull, so every column read here except
                        ' Description must be non-null in the row. Description uses ToString,
                        ' which turns DBNull into an empty string.
                        typFMS_JournalDetail.ID = CLng(.Item("ID"))
                        typFMS_JournalDetail.JournalHeaderID = CLng(.Item("JournalHeaderID"))
                        typFMS_JournalDetail.JournalLineNo = CLng(.Item("JournalLineNo"))
                        typFMS_JournalDetail.GL_LocationID = CLng(.Item("GL_LocationID"))
                        typFMS_JournalDetail.GL_AccountID = CLng(.Item("GL_AccountID"))
                        typFMS_JournalDetail.Amount = CDec(.Item("Amount"))
                        typFMS_JournalDetail.Description = .Item("Description").ToString()

                        ' The stored integer is cast to YesNoType; the insert and update builders
                        ' write it back with CInt, so the column round-trips as a number.
                        typFMS_JournalDetail.IsReconciled = CType(CInt(.Item("IsReconciled")), YesNoType)
                        typFMS_JournalDetail.ParentJournalID = CLng(.Item("ParentJournalID"))
                        typFMS_JournalDetail.EnteredAmount = CDbl(.Item("EnteredAmount"))
                        typFMS_JournalDetail.BASCategoryID = CLng(.Item("BASCategoryID"))
                        typFMS_JournalDetail.ExchangeRate = CDec(.Item("ExchangeRate"))
                        typFMS_JournalDetail.CurrencyID = CLng(.Item("CurrencyID"))

                    End With
                ' An empty result leaves every field at its default, and the caller cannot tell
                ' that apart from a real row unless it checks ID.
                Case Else
            End Select

        Catch ex As Exception
            'Generic error.  Call chlHandler.Err_Handler populating typFMS_JournalDetail with error stuff
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned even after an error, so this function never returns Nothing.
        Return typFMS_JournalDetail

    End Function

    ''' <summary>
    ''' Overwrites the row whose ID matches typFMS_JournalDetail.ID, using the full update builder.
    ''' The result is True only when ExecSQL reports success.
    ''' </summary>
    Public Shared Function UpdateFMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim strSQL As String
            strSQL = GetSQL_Update_FMS_JournalDetail(typFMS_JournalDetail, typConnection)
            ' When ExecSQL returns False, the connector's stored exception is passed to
            ' Err_Handler, and blnReturn stays False.
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                blnReturn = True
            Else
                'something went wrong, get data for Err_Handler

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
        Catch ex As Exception
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Inserts one line from the object. The caller must already have set JournalHeaderID and
    ''' JournalLineNo, because nothing here assigns them.
    ''' </summary>
    Public Shared Function InsertFMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim strSQL As String
            strSQL = GetSQL_Insert_FMS_JournalDetail(typFMS_JournalDetail, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                blnReturn = True

            Else
                'something went wrong, get data for Err_Handler

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
        Catch ex As Exception
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Builds a next-number query for JournalLineNo, scoped by SearchClause to one header so that
    ''' numbering restarts per journal. On error it returns an empty string, not a LogCriticalError
    ''' call.
    ''' </summary>
    Private Shared Function GetSQL_JournalLineNo(
         ByVal lJournalHeaderID As Long,
        ByVal typConnection As clsConnectionVars
        ) As String
        Dim strSQL As String = ""

        Try
            ' The clause starts with a space because GetSQL_GetNextNumber appends it to its own
            ' SQL text.
            Dim SearchClause As String = " WHERE [JournalHeaderID] = " & lJournalHeaderID
            strSQL = clsCommonFunctions.GetSQL_GetNextNumber("FMS_JournalDetail", "JournalLineNo", typConnection, SearchClause)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function


    Public Shared Function GetSQL_SaveJournalDetailFromDistribution(ByVal lJournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' The INSERT column list is matched by position to the SELECT below. The header ID and
            ' the literal 1 fill the first two columns, and MainTable's columns fill the rest in
            ' order, so reordering either list puts values into the wrong columns.
            strSQL = " INSERT INTO " & vbNewLine
            strSQL &= " [FMS_JournalDetail] " & vbNewLine
            strSQL &= " ( " & vbNewLine
            strSQL &= "  [JournalHeaderID] " & vbNewLine
            strSQL &= ", [JournalLineNo] " & vbNewLine
            strSQL &= ", [GL_LocationID] " & vbNewLine
            strSQL &= ", [GL_AccountID] " & vbNewLine
            strSQL &= ", [Description] " & vbNewLine
            strSQL &= ", [Amount] " & vbNewLine
            strSQL &= ", [ExchangeRate] " & vbNewLine
            strSQL &= ", [CurrencyID] " & vbNewLine
            strSQL &= " ) " & vbNewLine
            strSQL &= " SELECT " & vbNewLine
            strSQL &= "   " & lJournalHeaderID & vbNewLine
            ' Every inserted row gets line number 1 here; the UPDATE further down replaces these
            ' values with a sequence.
            strSQL &= "   , 1 AS [LineNumber] " & vbNewLine
            strSQL &= "   , * " & vbNewLine
            strSQL &= "   FROM " & vbNewLine
            strSQL &= "   (" & vbNewLine
            strSQL &= "       SELECT " & vbNewLine
            strSQL &= "           DD.[GL_LocationID] " & vbNewLine
            strSQL &= "           , DD.[GL_AccountID] " & vbNewLine
            ' Each line takes the header's JournalDescription. Because of the LEFT JOIN, this is
            ' NULL when no header row matches.
            strSQL &= "           , JH.JournalDescription AS [Description] " & vbNewLine
            strSQL &= "           , SUM(DD.[Amount]) As [Amount] " & vbNewLine
            strSQL &= "           , DD.ExchangeRate " & vbNewLine
            strSQL &= "           , DD.CurrencyID " & vbNewLine
            strSQL &= "       FROM " & vbNewLine
            strSQL &= "           [FMS_DistributionDetail] AS [DD] " & vbNewLine
            strSQL &= "           LEFT JOIN " & vbNewLine
            strSQL &= "           [FMS_JournalHeader] AS [JH]" & vbNewLine
            strSQL &= "           ON JH.ID = DD.JournalHeaderID " & vbNewLine
            strSQL &= "       WHERE " & vbNewLine
            strSQL &= "           DD.[JournalHeaderID] = " & lJournalHeaderID & vbNewLine
            strSQL &= "       GROUP BY " & vbNewLine
            ' Grouping merges rows that agree on all five keys. For example, two distribution rows
            ' with the same location, account, rate and currency and amounts 40 and 60 become one
            ' line of 100. A different exchange rate keeps them apart.
            strSQL &= "           DD.[GL_AccountID], DD.[GL_LocationID], JH.JournalDescription, DD.ExchangeRate, DD.CurrencyID " & vbNewLine
            strSQL &= "   ) AS [MainTable]" & vbNewLine & vbNewLine
            ' The UPDATE assigns @LineNo + 1 to both the variable and the column in one step, so
            ' successive rows get 1, 2, 3. This applies to every line of the header, including any
            ' that existed before this insert.
            strSQL &= " DECLARE @LineNo BIGINT " & vbNewLine
            strSQL &= " SET @LineNo = 0 " & vbNewLine
            strSQL &= " UPDATE FMS_JournalDetail " & vbNewLine
            strSQL &= " " & vbTab & "SET @LineNo = [JournalLineNo] = @LineNo + 1 " & vbNewLine
            strSQL &= " WHERE [JournalHeaderID] = " & lJournalHeaderID & vbNewLine & vbNewLine
            ' This runs after the insert so that the journal line IDs exist. It writes back to
            ' each distribution row the ID of a line with the same location, account, currency,
            ' exchange rate and header. The match uses only those five columns.
            strSQL &= "UPDATE FMS_DistributionDetail SET JournalLineID = FMS_JournalDetail.ID " & vbNewLine
            strSQL &= "FROM FMS_DistributionDetail " & vbNewLine
            strSQL &= "INNER JOIN FMS_JournalDetail ON FMS_JournalDetail.GL_LocationID = FMS_DistributionDetail.GL_LocationID " & vbNewLine
            strSQL &= "AND FMS_JournalDetail.GL_AccountID = FMS_DistributionDetail.GL_AccountID " & vbNewLine
            strSQL &= "AND FMS_JournalDetail.CurrencyID = FMS_DistributionDetail.CurrencyID " & vbNewLine
            strSQL &= "AND FMS_JournalDetail.ExchangeRate = FMS_DistributionDetail.ExchangeRate " & vbNewLine
            strSQL &= "AND FMS_JournalDetail.JournalHeaderID = FMS_DistributionDetail.JournalHeaderID" & vbNewLine
            strSQL &= "WHERE FMS_DistributionDetail.JournalHeaderID = " & lJournalHeaderID & vbNewLine

        Catch ex As Exception

            ' On a build failure the caller receives a call to a logging procedure instead of
            ' partial SQL, so executing the result does not run a half-built statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the object's ID is ignored on insert. Decimal and
    ''' Double values are formatted with invariant culture so the separator is always a period. For
    ''' example, 12.5 becomes "12.5" and not "12,5" under a comma-decimal culture.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_JournalDetail
                strSQL = " INSERT INTO [FMS_JournalDetail] "
                strSQL &= " ( "
                strSQL &= "  [JournalHeaderID] "
                strSQL &= ", [JournalLineNo] "
                strSQL &= ", [GL_LocationID] "
                strSQL &= ", [GL_AccountID] "
                strSQL &= ", [Amount] "
                strSQL &= ", [Description] "
                strSQL &= ", [IsReconciled] "
                strSQL &= ", [ParentJournalID] "
                strSQL &= ", [EnteredAmount] "
                strSQL &= ", [BASCategoryID] "
                strSQL &= ", [ExchangeRate] "
                strSQL &= " , [CurrencyID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .JournalHeaderID
                strSQL &= ", " & .JournalLineNo
                strSQL &= ", " & .GL_LocationID
                strSQL &= ", " & .GL_AccountID
                strSQL &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Str2SQL turns the description into an SQL string literal; the other values are
                ' numeric and are concatenated as they are.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' The enum is written as its underlying integer, matching how Populate reads it
                ' back.
                strSQL &= ", " & CInt(.IsReconciled)
                strSQL &= ", " & .ParentJournalID
                strSQL &= ", " & .EnteredAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .BASCategoryID
                strSQL &= ", " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .CurrencyID
                strSQL &= " ) "

            End With
        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Sets every column except ID and ParentJournalID from the object and matches the row by ID.
    ''' ParentJournalID keeps whatever the database already holds.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_JournalDetail

                strSQL = " UPDATE [FMS_JournalDetail] "
                strSQL &= " SET "
                strSQL &= "  [JournalHeaderID] = " & .JournalHeaderID
                strSQL &= ", [JournalLineNo] = " & .JournalLineNo
                strSQL &= ", [GL_LocationID] = " & .GL_LocationID
                strSQL &= ", [GL_AccountID] = " & .GL_AccountID
                strSQL &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [IsReconciled] = " & CInt(.IsReconciled)
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", [EnteredAmount] = " & (.EnteredAmount).ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [BASCategoryID] = " & (.BASCategoryID)
                strSQL &= ", [ExchangeRate] = " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [CurrencyID] = " & .CurrencyID

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With
        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Unlike the full update, this one does not touch Description, IsReconciled or
    ''' ParentJournalID. It also concatenates Amount, EnteredAmount and ExchangeRate with default
    ''' string conversion instead of invariant-culture formatting.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_JournalDetail_NonML(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_JournalDetail

                strSQL = " UPDATE [FMS_JournalDetail] "
                strSQL &= " SET "
                strSQL &= "  [JournalHeaderID] = " & .JournalHeaderID
                strSQL &= ", [JournalLineNo] = " & .JournalLineNo
                strSQL &= ", [GL_LocationID] = " & .GL_LocationID
                strSQL &= ", [GL_AccountID] = " & .GL_AccountID
                strSQL &= ", [Amount] = " & .Amount
                strSQL &= ", [EnteredAmount] = " & (.EnteredAmount)
                strSQL &= ", [BASCategoryID] = " & (.BASCategoryID)
                strSQL &= ", [ExchangeRate] = " & .ExchangeRate
                strSQL &= ", [CurrencyID] = " & .CurrencyID

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With
        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes the single row whose ID equals the object's ID; other fields of the object are not
    ''' used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_JournalDetail(typFMS_JournalDetail As cls_FMS_JournalDetail, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [FMS_JournalDetail] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typFMS_JournalDetail.ID
        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Overload that deletes every line belonging to one journal header.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_JournalDetail(
     ByVal lJournalHeaderID As Long,
     typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [FMS_JournalDetail] "
            strSQL &= " WHERE "
            strSQL &= " [JournalHeaderID] = " & lJournalHeaderID
        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Base SELECT used by the Get functions and by the data view query. sCondition is appended
    ''' verbatim, so it must begin with a space and a WHERE or ORDER BY clause. sAmountName renames
    ''' only the Amount column.
    ''' </summary>
    Public Shared Function GetSQL_FMS_JournalDetail(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal sAmountName As String = "") As String
        Dim strSQL As String = ""
        Try


            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [JournalHeaderID] "
            strSQL &= ", [JournalLineNo] "
            strSQL &= ", [GL_LocationID] "
            strSQL &= ", [GL_AccountID] "
            strSQL &= ", [Amount] "
            ' For example, passing "OrigAmount" produces "[Amount]  AS OrigAmount", so an outer
            ' query can define its own Amount.
            If sAmountName <> "" Then strSQL &= " AS " & sAmountName

            strSQL &= ", [Description] "
            strSQL &= ", [IsReconciled] "
            strSQL &= ", [ParentJournalID] "
            strSQL &= ", [EnteredAmount] "
            strSQL &= ", [BASCategoryID] "
            strSQL &= ", [ExchangeRate] "
            strSQL &= ", [CurrencyID] "
            strSQL &= " FROM [FMS_JournalDetail] "

            ' An empty sCondition returns every row in the table.
            strSQL &= sCondition


        Catch ex As Exception


            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Looks up one line by ID through the search-clause overload; overload resolution picks that
    ''' one because the first argument here is a String.
    ''' </summary>
    Public Shared Function GetFMS_JournalDetail(lFMS_JournalDetailID As Long, typConnection As clsConnectionVars) As cls_FMS_JournalDetail
        Dim typFMS_JournalDetail As New cls_FMS_JournalDetail
        Try

            typFMS_JournalDetail = GetFMS_JournalDetail(" WHERE [ID] = " & lFMS_JournalDetailID, typConnection)

        Catch ex As Exception
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_JournalDetail
    End Function

    ''' <summary>
    ''' Returns every line of one header as an array. It returns an empty array, not Nothing, when
    ''' there are no rows or on error.
    ''' </summary>
    Public Shared Function GetJournalDetail(lFMS_JournalHeaderID As Long, typConnection As clsConnectionVars) As cls_FMS_JournalDetail()
        Dim strSQL As String
        Dim dtsTableDataset As DataSet
        Dim RowCount As Integer
        Dim arr_Params() As cls_FMS_JournalDetail = {}
        Try
            strSQL = GetSQL_FMS_JournalDetail(typConnection, " WHERE [JournalHeaderID] = " & lFMS_JournalHeaderID)
            dtsTableDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTableDataset)
                Case TrueFalseErrorType.Error
                    'populate chlHandler with error stuff
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsTableDataset.Tables(0)
                        For RowCount = 0 To CInt(.Rows.Count - 1)
                            ' The array grows by one element per row. Preserve keeps the objects
                            ' already stored.
                            ReDim Preserve arr_Params(RowCount)
                            ' Populate receives the whole dataset plus the row index, and checks
                            ' DatasetIsEmpty again for each row before reading that one.
                            arr_Params(RowCount) = Populate_FMS_JournalDetail(dtsTableDataset, typConnection, RowCount)
                        Next
                    End With
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetJournalDetail = arr_Params
    End Function

    ''' <summary>
    ''' Returns a display view of one journal's lines, with effective amounts, local-currency debit
    ''' and credit, account and tax-category names in the current language, and currency fallbacks.
    ''' Rows are ordered by line number, and lines for lExcludeAccountID are left out when it is
    ''' positive.
    ''' </summary>
    Public Shared Function GetJournalDetail_Dataview(ByVal lJournalHeaderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lExcludeAccountID As Long = -1) As DataView
        Dim strSQL As String
        Dim dtvTableDataview As New DataView
        Try
            ' The company's operating currency stands in for lines whose CurrencyID is 0.
            Dim lOperCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
            ' Looks up that currency's code, which is used when a line's currency has no matching
            ' Param row.
            Dim strDefaultCurrencyCode As String = clsParamVar.GetValue(typConnection, "CURRENCY_TYPE", ManageParameters.ReturnTypes.ID, lOperCurrencyID, ManageParameters.ReturnTypes.Code, False, False)
            strSQL = " SELECT " & vbNewLine
            strSQL &= " JD.ID, JD.JournalHeaderID, JD.JournalLineNo, JD.GL_LocationID, JD.GL_AccountID, JD.OrigAmount, JD.Description, JD.IsReconciled, JD.ParentJournalID, JD.EnteredAmount, JD.BASCategoryID " & vbNewLine
            ' The effective Amount is EnteredAmount, or the stored amount when EnteredAmount is
            ' exactly zero. This same expression is repeated in every computed column below.
            strSQL &= " ,CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
            strSQL &= "   JD.OrigAmount " & vbNewLine
            strSQL &= " ELSE " & vbNewLine
            strSQL &= "   JD.EnteredAmount " & vbNewLine
            strSQL &= " END AS Amount " & vbNewLine
            ' LocalAmount divides the effective amount by the rate, with a zero rate treated as 1,
            ' and rounds to 2 places. For example, 110 at rate 1.1 gives 100.00.
            strSQL &= " , ROUND(CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
            strSQL &= "   JD.OrigAmount " & vbNewLine
            strSQL &= " ELSE " & vbNewLine
            strSQL &= "   JD.EnteredAmount " & vbNewLine
            strSQL &= " END / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) AS LocalAmount " & vbNewLine
            strSQL &= " ,GL_LOC.Code AS [GL_Location]" & vbNewLine
            strSQL &= " ,GL_ACC.GL_AccountNo AS [GL_AcctNo] " & vbNewLine
            strSQL &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "ACC", "ACC_ML", "GL_AcctName") & vbNewLine
            ' Debit is LocalAmount when the effective amount is positive; otherwise it is 0.
            strSQL &= ", CASE WHEN (CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
            strSQL &= "   JD.OrigAmount " & vbNewLine
            strSQL &= " ELSE " & vbNewLine
            strSQL &= "   JD.EnteredAmount " & vbNewLine
            strSQL &= " END) > 0 THEN" & vbNewLine
            strSQL &= "       ROUND(CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
            strSQL &= "           JD.OrigAmount " & vbNewLine
            strSQL &= "       ELSE " & vbNewLine
            strSQL &= "           JD.EnteredAmount " & vbNewLine
            strSQL &= "       END / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) " & vbNewLine
            strSQL &= " ELSE 0 END AS [Debit] " & vbNewLine
            ' Credit is the negated LocalAmount when the effective amount is negative. For
            ' example, -55 at rate 1.1 gives Credit 50.00 and Debit 0. A zero amount gives 0 in
            ' both.
            strSQL &= ", CASE WHEN (CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
            strSQL &= "   JD.OrigAmount " & vbNewLine
            strSQL &= " ELSE " & vbNewLine
            strSQL &= "   JD.EnteredAmount " & vbNewLine
            strSQL &= " END) < 0 THEN" & vbNewLine
            strSQL &= "       ROUND((CASE WHEN EnteredAmount = 0 THEN " & vbNewLine
            strSQL &= "           JD.OrigAmount " & vbNewLine
            strSQL &= "       ELSE " & vbNewLine
            strSQL &= "           JD.EnteredAmount " & vbNewLine
            strSQL &= "       END / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END) * -1, 2) " & vbNewLine
            strSQL &= " ELSE 0 END AS [Credit] "
            strSQL &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_BASCat", "P_BASCat_ML", "BASCategoryCode") & vbNewLine
            ' Lines with any BASCategoryID above zero are flagged as taxable.
            strSQL &= ", CASE WHEN BASCategoryID > 0 THEN 1 ELSE 0 END AS TaxableFlag " & vbNewLine
            ' These two columns replace stored zeros with the operating currency and a rate of 1,
            ' so the view never shows a zero rate.
            strSQL &= ", CASE WHEN [JD].CurrencyID = 0 THEN " & lOperCurrencyID & " ELSE [JD].[CurrencyID] END AS CurrencyID "
            strSQL &= ", CASE WHEN [JD].ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END AS ExchangeRate "
            ' When the LEFT JOIN finds no Param row for the currency, the operating currency's
            ' code is shown instead.
            strSQL &= ", ISNULL([P_Currency].Code, " & typConnection.dbcConnector.Str2SQL(strDefaultCurrencyCode) & ") AS CurrencyCode "
            strSQL &= " FROM " & vbNewLine
            strSQL &= " ( " & vbNewLine
            ' The stored Amount is aliased to OrigAmount so that the JD columns do not clash with the
            ' computed Amount column above.
            strSQL &= GetSQL_FMS_JournalDetail(typConnection, " WHERE [JournalHeaderID] = " & lJournalHeaderID, "OrigAmount") & vbNewLine
            strSQL &= " ) AS [JD] " & vbNewLine
            strSQL &= " LEFT JOIN [FMS_GL_Location] AS [GL_LOC] ON JD.GL_LocationID = GL_LOC.ID " & vbNewLine
            strSQL &= " LEFT JOIN [FMS_GL_Account] AS [GL_ACC] ON JD.GL_AccountID = GL_ACC.ID " & vbNewLine
            strSQL &= " LEFT JOIN [FMS_Account] AS [ACC] ON GL_ACC.AccountID = ACC.ID " & vbNewLine
            ' Name lookups are limited to the handler's current language. A missing translation
            ' leaves the ML columns NULL, and GetSQL_MLField decides what is shown then.
            strSQL &= " LEFT JOIN [FMS_Account_ML] AS [ACC_ML] ON ( ACC.ID = ACC_ML.FMS_AccountID AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")" & vbNewLine
            strSQL &= " LEFT JOIN [Param] AS [P_BASCat] ON P_BASCat.ID = JD.BASCategoryID " & vbNewLine
            strSQL &= " LEFT JOIN [Param_ML] AS [P_BASCat_ML] ON [P_BASCat_ML].ParamID = [P_BASCat].[ID] AND [P_BASCat_ML].LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            strSQL &= " LEFT JOIN [Param] AS [P_Currency] ON [P_Currency].[ID] = [JD].CurrencyID "

            ' The default of -1, or any value of 0 or less, applies no exclusion. The filter acts
            ' on the outer query, after the joins.
            If lExcludeAccountID > 0 Then
                strSQL &= " WHERE JD.GL_AccountID <> " & lExcludeAccountID
            End If
            strSQL &= " ORDER BY JD.JournalLineNo "

            ' GetDataView runs the finished query; the New DataView created above is returned
            ' unchanged if this line throws.
            dtvTableDataview = typConnection.dbcConnector.GetDataView(strSQL)

            ' SetDefault is only called when a table came back, so an empty or failed fetch skips
            ' it.
            If Not dtvTableDataview Is Nothing AndAlso Not dtvTableDataview.Table Is Nothing Then
                gcmlFunction.SetDefault(dtvTableDataview.Table.DataSet, "")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvTableDataview
    End Function

    ''' <summary>
    ''' Runs the base SELECT with the given clause and populates the object from the first returned
    ''' row only. Any further rows that match are ignored.
    ''' </summary>
    Public Shared Function GetFMS_JournalDetail(sSearchClause As String, typConnection As clsConnectionVars) As cls_FMS_JournalDetail
        Dim typFMS_JournalDetail As New cls_FMS_JournalDetail
        Dim strSQL As String
        Try
            strSQL = GetSQL_FMS_JournalDetail(typConnection, sSearchClause)
            ' Populate handles an empty result by returning a blank object, so no row count is
            ' checked here.
            typFMS_JournalDetail = Populate_FMS_JournalDetail(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            'Generic error.  Call chlHandler.Err_Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_JournalDetail
    End Function

#End Region

End Class
