''' <summary>
''' Reads and writes rows of the FMS_ExchangeRate table as cls_FMS_ExchangeRate objects, and looks
''' up the rate that applies to a currency on a given day. Lookups build a SELECT with
''' GetSQL_FMS_ExchangeRate, fetch a DataSet through typConnection.dbcConnector and map one row with
''' Populate_FMS_ExchangeRate. Saving goes through SaveExchangeRate, which runs the single batch
''' from GetSQL_Save_FMS_ExchangeRate inside a transaction. That batch holds both the update and the
''' insert, and lets the server choose one by whether a row with the same CurrencyID and
''' EffectiveDateTime exists. Errors are reported through typConnection.chlHandler and become
''' default return values instead of exceptions.
''' </summary>
Public Class clsExchangeRate

    ''' <summary>
    ''' Maps only the row at index iRow of the first table, the first row by default. An empty
    ''' DataSet or the connector's Error result returns a new object with default fields. An
    ''' exception, such as an iRow past the last row, is reported, and the object comes back with
    ''' whatever fields were set before it. The three nullable date columns are skipped when DBNull,
    ''' which leaves those fields at their default Date value.
    ''' </summary>
    Public Shared Function Populate_FMS_ExchangeRate(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Int32 = 0) As cls_FMS_ExchangeRate
        Dim typNewExchangeRate As New cls_FMS_ExchangeRate

        Try
            '*** Check for empty Dataset.
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))

                '*** Dataset IS populated, so go ahead and populate the object.
                Case DBConnector.TrueFalseErrorType.False

                    '*** Populate the exchange rate object from the DataSet.
                    With typNewExchangeRate
                        Dim row As DataRow = dtsDataset.Tables(0).Rows(iRow)
                        .ID = CLng(row.Item("ID"))
                        .CurrencyID = CLng(row.Item("CurrencyID"))
                        .ExchangeRate = CDbl(row.Item("ExchangeRate"))

                        If Not (IsDBNull(row.Item("EffectiveDateTime"))) Then .EffectiveDateTime = CDate(row.Item("EffectiveDateTime"))

                        .EnteredByID = CLng(row.Item("EnteredByID"))

                        If Not (IsDBNull(row.Item("DateEntered"))) Then .DateEntered = CDate(row.Item("DateEntered"))

                        .LastUserID = CLng(row.Item("LastUserID"))

                        If Not (IsDBNull(row.Item("LastUpdated"))) Then .LastUpdated = CDate(row.Item("LastUpdated"))

                        .Active = CType(row.Item("Active"), DBConnector.YesNoType)
                        row = Nothing
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (typNewExchangeRate)
    End Function

    ''' <summary>
    ''' Returns False at once, without rollback or report, if no transaction could be started.
    ''' Otherwise the upsert batch executes and commits as one unit, so the existence test and the
    ''' write it chooses share one transaction. Any failure rolls back, reports the connector's
    ''' stored error and clears it for later callers.
    ''' </summary>
    Public Shared Function SaveExchangeRate(ByVal typFMS_ExchangeRate As cls_FMS_ExchangeRate, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolSuccess_flag As Boolean = False

        Try
            Dim strSQL As String = ""

            '*** Start transaction.
            If Not (typConnection.dbcConnector.BeginTransaction()) Then Return (False)

            '*** Create the save SQL statement.
            strSQL = GetSQL_Save_FMS_ExchangeRate(typFMS_ExchangeRate, typConnection)

            '*** Execute the SQL statement.
            bolSuccess_flag = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolSuccess_flag Then bolSuccess_flag = typConnection.dbcConnector.CommitTransaction()

            '*** Test the results.
            If bolSuccess_flag = False Then
                '*** Update failed... rollback results.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), _
                    MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (bolSuccess_flag)
    End Function

    ''' <summary>
    ''' Builds the insert for a new rate. EnteredByID and LastUserID both take chlHandler.UserID,
    ''' and both entry dates take the server's getdate(), so the object's own values for those four
    ''' fields are not used. ID is left out for the database to supply.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_ExchangeRate(ByVal typFMS_ExchangeRate As cls_FMS_ExchangeRate, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnSQL As String = ""

        Try
            With typFMS_ExchangeRate
                strReturnSQL = " INSERT INTO [FMS_ExchangeRate] "
                strReturnSQL &= " ( "
                '*** External Field List.
                strReturnSQL &= "  [CurrencyID] "
                strReturnSQL &= ", [ExchangeRate] "
                strReturnSQL &= ", [EffectiveDateTime] "
                strReturnSQL &= ", [EnteredByID] "
                strReturnSQL &= ", [DateEntered] "
                strReturnSQL &= ", [LastUserID] "
                strReturnSQL &= ", [LastUpdated] "
                strReturnSQL &= ", [Active] "
                strReturnSQL &= " ) "
                strReturnSQL &= " VALUES "
                strReturnSQL &= " ( "
                '*** External Field List.
                strReturnSQL &= "  " & .CurrencyID
                ' InvariantCulture keeps a period as the decimal separator, so 1.25 stays 1.25
                ' under any culture and is not split into two SQL values.
                strReturnSQL &= ", " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' The same Date2SQL conversion is used in the update's WHERE and in the save's
                ' existence test, so the value written here is the value those later statements
                ' match on.
                strReturnSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EffectiveDateTime)
                strReturnSQL &= ", " & typConnection.chlHandler.UserID
                strReturnSQL &= ", getdate() "
                strReturnSQL &= ", " & typConnection.chlHandler.UserID
                strReturnSQL &= ", getdate() "
                strReturnSQL &= ", " & .Active
                strReturnSQL &= " ) "
            End With
        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (strReturnSQL)

    End Function

    ''' <summary>
    ''' Rewrites the row or rows matching CurrencyID and EffectiveDateTime, not ID. CurrencyID is
    ''' set to the value it is matched on, so it never changes here. EnteredByID and DateEntered are
    ''' left as stored. LastUserID comes from chlHandler.UserID, as in the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_ExchangeRate(ByVal typFMS_ExchangeRate As cls_FMS_ExchangeRate, ByVal typConnection As clsConnectionVars) As String
        Dim strReturnSQL As String = ""

        Try
            With typFMS_ExchangeRate
                strReturnSQL = " UPDATE [FMS_ExchangeRate] "
                strReturnSQL &= " SET "
                '*** Modifiable SET values

                strReturnSQL &= "  [CurrencyID] = " & .CurrencyID
                strReturnSQL &= ", [ExchangeRate] = " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturnSQL &= ", [EffectiveDateTime] = " & typConnection.dbcConnector.Date2SQL(.EffectiveDateTime)
                strReturnSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                strReturnSQL &= ", [LastUpdated] = getdate() "
                strReturnSQL &= ", [Active] = " & .Active

                strReturnSQL &= " WHERE "
                strReturnSQL &= " [CurrencyID] = " & .CurrencyID
                ' Matching on both CurrencyID and EffectiveDateTime means every row sharing that
                ' pair is rewritten, not just one ID.
                strReturnSQL &= " AND EffectiveDateTime = " & typConnection.dbcConnector.Date2SQL(.EffectiveDateTime)

            End With
        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (strReturnSQL)
    End Function

    ''' <summary>
    ''' Builds one batch: IF EXISTS on CurrencyID and EffectiveDateTime, with the update in the
    ''' first BEGIN block and the insert in the ELSE block. Both statements are built every time,
    ''' and the server runs only one. Example: saving currency 5 twice with the same
    ''' EffectiveDateTime inserts a row the first time. The second time it updates that row's
    ''' ExchangeRate, Active, LastUserID and LastUpdated. If either builder fails, its
    ''' LogCriticalError call sits inside its branch and the rest of the batch stays intact.
    ''' </summary>
    Public Shared Function GetSQL_Save_FMS_ExchangeRate(ByVal typExchangeRate As cls_FMS_ExchangeRate, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnSQL As String = ""
        Try

            '*** Decide on an update or insert and run appropriate SQL statement.
            strReturnSQL = "IF EXISTS(SELECT ID FROM FMS_ExchangeRate WHERE CurrencyID = " & typExchangeRate.CurrencyID & vbCrLf
            strReturnSQL &= " AND EffectiveDateTime = " & typConnection.dbcConnector.Date2SQL(typExchangeRate.EffectiveDateTime) & ")" & vbCrLf
            strReturnSQL &= " BEGIN " & vbCrLf
            strReturnSQL &= GetSQL_Update_FMS_ExchangeRate(typExchangeRate, typConnection) & vbCrLf
            strReturnSQL &= " END " & vbCrLf
            strReturnSQL &= " ELSE " & vbCrLf
            strReturnSQL &= " BEGIN " & vbCrLf
            strReturnSQL &= GetSQL_Insert_FMS_ExchangeRate(typExchangeRate, typConnection) & vbCrLf
            strReturnSQL &= " END " & vbCrLf
        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (strReturnSQL)
    End Function

    ''' <summary>
    ''' Deletes by ID, unlike the update, which matches on CurrencyID and EffectiveDateTime.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_ExchangeRate(ByVal typFMS_ExchangeRate As cls_FMS_ExchangeRate, ByVal typConnection As clsConnectionVars) As String
        Dim strReturnSQL As String = ""

        Try
            strReturnSQL = " DELETE [FMS_ExchangeRate] "
            strReturnSQL &= " WHERE "
            strReturnSQL &= " [ID] = " & typFMS_ExchangeRate.ID

        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must begin with its own space and keyword
    ''' such as WHERE. These column names are the ones Populate_FMS_ExchangeRate reads by name.
    ''' </summary>
    Public Shared Function GetSQL_FMS_ExchangeRate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strReturnSQL As String = ""

        Try
            strReturnSQL = " SELECT "
            '*** External field list.
            strReturnSQL &= "  [ID] "
            strReturnSQL &= ", [CurrencyID] "
            strReturnSQL &= ", [ExchangeRate] "
            strReturnSQL &= ", [EffectiveDateTime] "
            strReturnSQL &= ", [EnteredByID] "
            strReturnSQL &= ", [DateEntered] "
            strReturnSQL &= ", [LastUserID] "
            strReturnSQL &= ", [LastUpdated] "
            strReturnSQL &= ", [Active] "
            strReturnSQL &= " FROM [FMS_ExchangeRate] "
            strReturnSQL &= sCondition

        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (strReturnSQL)

    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" and delegates to the string overload. With no match the result is a
    ''' new object with default fields.
    ''' </summary>
    Public Shared Function GetFMS_ExchangeRate(ByVal lFMS_ExchangeRateID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_ExchangeRate
        Dim typReturnFMS_ExchangeRate As New cls_FMS_ExchangeRate

        Try
            typReturnFMS_ExchangeRate = GetFMS_ExchangeRate(" WHERE [ID] = " & lFMS_ExchangeRateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                    MsgBoxStyle.Critical)
        End Try

        Return (typReturnFMS_ExchangeRate)
    End Function

    ''' <summary>
    ''' When the clause matches several rows, only the first is mapped, because
    ''' Populate_FMS_ExchangeRate is called without iRow.
    ''' </summary>
    Public Shared Function GetFMS_ExchangeRate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_ExchangeRate
        Dim typReturnFMS_ExchangeRate As New cls_FMS_ExchangeRate

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_FMS_ExchangeRate(typConnection, sSearchClause)
            typReturnFMS_ExchangeRate = Populate_FMS_ExchangeRate(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                MsgBoxStyle.Critical)
        End Try

        Return (typReturnFMS_ExchangeRate)
    End Function

    ''' <summary>
    ''' Returns the rate of the newest active row for the currency whose EffectiveDateTime is not
    ''' after the start of dteEffectiveDate's day. .Date drops the time of day, so the cut-off is
    ''' midnight. Example: active rates effective on day 1 and day 10 of a month, asked for day 5 at
    ''' 15:00, give a cut-off of day 5 at 00:00. Only the day 1 row qualifies, and TOP 1 with ORDER
    ''' BY EffectiveDateTime DESC picks it. With no matching row or on any error the result is 0,
    ''' the Decimal default.
    ''' </summary>
    Public Shared Function GetExchangeRateValue(ByVal lCurrencyID As Int64, ByVal dteEffectiveDate As Date, ByVal typConnection As clsConnectionVars) As Decimal
        Dim dblReturnValue As Decimal

        Try
            Dim strSQL As String = ""
            ' & 1 appends the digit 1, so only rows whose Active column equals 1 qualify.
            strSQL = "SELECT TOP 1 ExchangeRate FROM FMS_ExchangeRate WHERE CurrencyID = " & lCurrencyID & " AND Active = " & 1
            strSQL &= " AND EffectiveDateTime <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date)
            strSQL &= " ORDER BY EffectiveDateTime DESC"

            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            '*** Check for empty Dataset.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                '*** Dataset IS populated, so go ahead and read the value.
                Case DBConnector.TrueFalseErrorType.False
                    ' TOP 1 leaves at most one row, so only row 0 is read.
                    dblReturnValue = CDec(dstDataset.Tables(0).Rows(0).Item("ExchangeRate"))
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), _
                    MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
            MsgBoxStyle.Critical)
        End Try

        Return (dblReturnValue)
    End Function

End Class
