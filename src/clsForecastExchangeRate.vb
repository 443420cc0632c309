' Reads and writes forecast exchange rates in the FMS_ForecastExchangeRate table by building SQL
' text and passing it to the connector held in clsConnectionVars. Reads use
' GetSQL_FMS_ForecastExchangeRate for the query text and Populate_FMS_ForecastExchangeRate to copy
' one result row into a cls_FMS_ForecastExchangeRate. Saves run an upsert from
' GetSQL_Save_FMS_ExchangeRate, which embeds the update and insert builders, inside a transaction.
' GetForecastExchangeRate looks up the rate in force on a given day. Every method reports
' exceptions through the connection's handler and returns a default or fallback value rather than
' throwing.
Option Explicit On
Option Strict On

Public Class clsForecastExchangeRate

#Region "Attributes"

#End Region


#Region "Select Functions"

    ''' <summary>
    ''' Copies row iRow (by default the first) of the dataset's first table into a new object. An
    ''' empty dataset leaves the object at its defaults (IDs 0, Active Yes), and a connector error
    ''' is reported instead. In every case an object is returned, never Nothing.
    ''' </summary>
    Public Shared Function Populate_FMS_ForecastExchangeRate(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_FMS_ForecastExchangeRate
        Dim typTempData As New cls_FMS_ForecastExchangeRate
        Dim typDataRow As DataRow
        Dim eError As DBConnector.TrueFalseErrorType

        Try

            eError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If Not eError = DBConnector.TrueFalseErrorType.Error Then
                If eError = DBConnector.TrueFalseErrorType.False Then
                    ' iRow is not range-checked here; an index past the last row raises an
                    ' exception that the Catch reports, and the object comes back empty.
                    typDataRow = dtsDataset.Tables(0).Rows(iRow)

                    'Load the cls_FMS_ForecastExchangeRate class with values

                    typTempData.ID = CLng(typDataRow("ID"))
                    ' The non-date columns are converted without a DBNull check, so a null in any
                    ' of them throws and the object is returned only partly filled.
                    typTempData.CurrencyID = CLng(typDataRow("CurrencyID"))
                    typTempData.ExchangeRate = CDbl(typDataRow("ExchangeRate"))

                    ' Nullable date columns are copied only when present; a null leaves the field
                    ' at the default Date value.
                    If Not IsDBNull(typDataRow("EffectiveDateTime")) Then typTempData.EffectiveDateTime = CDate(typDataRow("EffectiveDateTime"))

                    typTempData.EnteredByID = CLng(typDataRow("EnteredByID"))

                    If Not IsDBNull(typDataRow("DateEntered")) Then typTempData.DateEntered = CDate(typDataRow("DateEntered"))

                    typTempData.LastUserID = CLng(typDataRow("LastUserID"))

                    If Not IsDBNull(typDataRow("LastUpdated")) Then typTempData.LastUpdated = CDate(typDataRow("LastUpdated"))

                    ' The stored value is cast straight to the enum, so the column must hold
                    ' values matching YesNoType's numeric members.
                    typTempData.Active = CType(typDataRow("Active"), DBConnector.YesNoType)

                    typDataRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return typTempData
    End Function

    ''' <summary>
    ''' Runs the upsert from GetSQL_Save_FMS_ExchangeRate in its own transaction and returns True
    ''' only when both execution and commit succeed.
    ''' </summary>
    Public Shared Function SaveExchangeRate(ByVal typFMS_ForecastExchangeRate As cls_FMS_ForecastExchangeRate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            ' If no transaction can be started, returns False without executing SQL or reporting
            ' anything.
            If Not typConnection.dbcConnector.BeginTransaction() Then
                Return False
            End If

            strSQL = clsForecastExchangeRate.GetSQL_Save_FMS_ExchangeRate(typFMS_ForecastExchangeRate, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Commit is attempted only after a successful execution, so a failed statement is
            ' never committed.
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A failure of either execution or commit rolls back, reports the connector's stored
            ' error, then clears that stored error.
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' An exception also triggers a rollback before being reported, and the method returns
            ' False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Builds one T-SQL batch that updates the row when one already exists for the same CurrencyID
    ''' and EffectiveDateTime and inserts otherwise, so saving twice for one currency and moment
    ''' keeps a single row. The object's ID plays no part in the match.
    ''' </summary>
    Public Shared Function GetSQL_Save_FMS_ExchangeRate(ByVal typFMS_ForecastExchangeRate As cls_FMS_ForecastExchangeRate, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = "IF EXISTS(SELECT ID FROM FMS_ForecastExchangeRate WHERE CurrencyID = " & typFMS_ForecastExchangeRate.CurrencyID & vbNewLine
            ' The match compares EffectiveDateTime as rendered by Date2SQL; the update's WHERE
            ' clause uses the same rendering, so the row found here is the row updated.
            strSQL = strSQL & " AND EffectiveDateTime = " & typConnection.dbcConnector.Date2SQL(typFMS_ForecastExchangeRate.EffectiveDateTime) & ")" & vbNewLine
            strSQL = strSQL & " BEGIN " & vbNewLine
            strSQL = strSQL & clsForecastExchangeRate.GetSQL_Update_FMS_ForecastExchangeRate(typFMS_ForecastExchangeRate, typConnection) & vbNewLine
            strSQL = strSQL & " END " & vbNewLine
            strSQL = strSQL & " ELSE " & vbNewLine
            strSQL = strSQL & " BEGIN " & vbNewLine
            strSQL = strSQL & clsForecastExchangeRate.GetSQL_Insert_FMS_ForecastExchangeRate(typFMS_ForecastExchangeRate, typConnection) & vbNewLine
            strSQL = strSQL & " END " & vbNewLine

        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError, so the caller
            ' executes that instead of a partial statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an INSERT for every column except ID, which is not supplied. DateEntered and
    ''' LastUpdated come from the server clock via getdate(), so those fields on the object are
    ''' ignored.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_ForecastExchangeRate(ByVal typFMS_ForecastExchangeRate As cls_FMS_ForecastExchangeRate, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typFMS_ForecastExchangeRate

                strSQL = " INSERT INTO [FMS_ForecastExchangeRate] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [CurrencyID] "
                strSQL = strSQL & ", [ExchangeRate] "
                strSQL = strSQL & ", [EffectiveDateTime] "
                strSQL = strSQL & ", [EnteredByID] "
                strSQL = strSQL & ", [DateEntered] "
                strSQL = strSQL & ", [LastUserID] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & ", [Active] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .CurrencyID
                ' Formatting with the invariant culture keeps a point as the decimal separator, so
                ' 1.25 stays 1.25 rather than becoming 1,25 under a comma-decimal locale, which
                ' SQL would read as two values.
                strSQL = strSQL & ", " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.EffectiveDateTime)
                strSQL = strSQL & ", " & .EnteredByID
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & ", " & .LastUserID
                strSQL = strSQL & ", getdate() "
                ' Active is written as its integer enum value.
                strSQL = strSQL & ", " & CInt(.Active)
                strSQL = strSQL & " ) "

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Rewrites every column of the row matched by CurrencyID and EffectiveDateTime. Unlike the
    ''' insert, DateEntered is taken from the object, so the object must carry the value already
    ''' stored or that value is replaced; only LastUpdated uses the server clock.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_ForecastExchangeRate(ByVal typFMS_ForecastExchangeRate As cls_FMS_ForecastExchangeRate, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typFMS_ForecastExchangeRate
                strSQL = " UPDATE [FMS_ForecastExchangeRate] "
                strSQL = strSQL & " SET "
                ' CurrencyID and EffectiveDateTime are set to the same values the WHERE clause
                ' matches on, so in effect they do not change.
                strSQL = strSQL & "  [CurrencyID] = " & .CurrencyID
                strSQL = strSQL & ", [ExchangeRate] = " & .ExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [EffectiveDateTime] = " & typConnection.dbcConnector.Date2SQL(.EffectiveDateTime)
                strSQL = strSQL & ", [EnteredByID] = " & .EnteredByID
                strSQL = strSQL & ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                strSQL = strSQL & ", [LastUserID] = " & .LastUserID
                strSQL = strSQL & ", [LastUpdated] = getdate() "
                strSQL = strSQL & ", [Active] = " & CInt(.Active)
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [CurrencyID] = " & .CurrencyID
                strSQL = strSQL & " AND EffectiveDateTime = " & typConnection.dbcConnector.Date2SQL(.EffectiveDateTime)
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed on the object's ID, unlike the save path, which keys on currency and
    ''' effective time.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_ForecastExchangeRate(ByVal typFMS_ForecastExchangeRate As cls_FMS_ForecastExchangeRate, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [FMS_ForecastExchangeRate] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typFMS_ForecastExchangeRate.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns a SELECT of all columns with sCondition appended verbatim after the FROM clause; it
    ''' must begin with a space and its own keyword, such as " WHERE [ID] = 5", and omitting it
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_ForecastExchangeRate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [CurrencyID] "
            strSQL = strSQL & ", [ExchangeRate] "
            strSQL = strSQL & ", [EffectiveDateTime] "
            strSQL = strSQL & ", [EnteredByID] "
            strSQL = strSQL & ", [DateEntered] "
            strSQL = strSQL & ", [LastUserID] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & ", [Active] "
            strSQL = strSQL & " FROM [FMS_ForecastExchangeRate] "
            strSQL = strSQL & sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Forms a WHERE clause on ID and delegates to the string overload; an ID with no row yields an
    ''' object with default fields.
    ''' </summary>
    Public Shared Function GetFMS_ForecastExchangeRate(ByVal lFMS_ForecastExchangeRateID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_ForecastExchangeRate
        Dim typReturn As New cls_FMS_ForecastExchangeRate

        Try
            typReturn = GetFMS_ForecastExchangeRate(" WHERE [ID] = " & lFMS_ForecastExchangeRateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the query for sSearchClause but loads only the first row returned, so a clause matching
    ''' several rows yields whichever one the database lists first.
    ''' </summary>
    Public Shared Function GetFMS_ForecastExchangeRate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_ForecastExchangeRate
        Dim typReturn As New cls_FMS_ForecastExchangeRate
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_FMS_ForecastExchangeRate(typConnection, sSearchClause)
            typReturn = Populate_FMS_ForecastExchangeRate(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Returns the rate in force on dteEffectiveDate: the newest active row for the currency whose
    ''' EffectiveDateTime is not after that day's midnight. With active rates effective on days 1
    ''' and 15, a request for day 20 gets the day-15 rate. Returns 0 when no row qualifies or on
    ''' error.
    ''' </summary>
    Public Shared Function GetForecastExchangeRate(ByVal lCurrencyID As Long, ByVal dteEffectiveDate As Date, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decReturn As Decimal

        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 ExchangeRate FROM FMS_ForecastExchangeRate WHERE CurrencyID = " & lCurrencyID & " AND Active = " & 1
            ' Only the date part of the request is used, so a rate effective at 09:00 on the
            ' requested day lies after that midnight and is picked up only from the next day.
            strSQL = strSQL & " AND EffectiveDateTime <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date)
            strSQL = strSQL & " ORDER BY EffectiveDateTime DESC"

            Dim dtsRates As DataSet
            dtsRates = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRates)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' An empty result leaves decReturn at its default of 0.
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' The value is converted to Decimal, whereas the data class holds ExchangeRate
                    ' as Double.
                    decReturn = CDec(dtsRates.Tables(0).Rows(0)("ExchangeRate"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return decReturn
    End Function

#End Region

End Class
