' Reads and writes rows of the FMS_PreInvoiceSublines table through shared functions that build
' SQL text and hand it to the connector carried in clsConnectionVars. The GetSQL_* builders
' produce INSERT, UPDATE, DELETE and SELECT statements. The Insert, Update and Save functions
' execute those statements. The Get functions run the SELECT and map each result row into a
' cls_FMS_PreInvoiceSublines through Populate_FMS_PreInvoiceSublines. Every function catches
' exceptions and passes them to the connection's chlHandler.Err_Handler with the current method
' name instead of rethrowing, so callers see failure only as a False result, a default object, an
' empty array or an EXEC LogCriticalError statement.
Imports System.Reflection
Imports DBConnector

Public Class clsPreInvoiceSubline

    ''' <summary>
    ''' Saves the sublines of the given pre-invoice line
    ''' </summary>
    Public Shared Function SavePreInvoiceSubLines(ByVal typInvoiceLine As cls_FMS_PreInvoiceLines, ByVal lInvoiceLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts as True so that an empty subline array, where the loop body never runs, reports
        ' success.
        SavePreInvoiceSubLines = True

        Try
            Dim sSQL As String = ""
            With typConnection.dbcConnector
                ' Sublines are numbered by their position in the array. With three sublines,
                ' LineID becomes 1, 2 and 3, and all three get the same PreInvoiceLineID.
                For iTempCount As Integer = 0 To typInvoiceLine.InvoiceSublines.Length - 1
                    With typInvoiceLine.InvoiceSublines(iTempCount)
                        ' The parent ID and LineID are written into the caller's subline objects
                        ' before the SQL is built, so the caller's array holds these values
                        ' afterwards as well.
                        .PreInvoiceLineID = lInvoiceLineID
                        .LineID = iTempCount + 1
                    End With

                    'Insert the subline data
                    sSQL = GetSQL_Insert_FMS_PreInvoiceSublines(typInvoiceLine.InvoiceSublines(iTempCount), typConnection)
                    ' Each subline is sent as its own ExecTransaction call. The result overwrites
                    ' the return value each time, so the value that reaches the caller is that of
                    ' the last statement sent.
                    SavePreInvoiceSubLines = .ExecTransaction(sSQL)
                    ' Stops at the first failed insert. If the second of three fails, the third is
                    ' never sent and the function returns False, while the first statement has
                    ' already been sent.
                    If SavePreInvoiceSubLines = False Then Exit For
                Next
            End With
        Catch ex As Exception
            ' Any exception, including one raised while building the SQL, is reported here and
            ' turns the result into False.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            SavePreInvoiceSubLines = False
        End Try

    End Function

    ''' <summary>
    ''' Allows to Populates the FMS_PreInvoiceSublines
    ''' </summary>
    ''' <param name="dtsDataset">The dataset to get the data from</param>
    ''' <param name="lRow">The row in the dataset to get the data from</param>
    ''' <returns>Returns the new FMS_PreInvoiceSublines class</returns>
    Public Shared Function Populate_FMS_PreInvoiceSublines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_PreInvoiceSublines

        ' A fresh object is created up front, so the function returns a default instance rather
        ' than Nothing when the dataset is unusable or reading fails.
        Populate_FMS_PreInvoiceSublines = New cls_FMS_PreInvoiceSublines
        Try
            ' Only the False result of DatasetIsEmpty fills the object from row lRow. Error
            ' reports the connector's stored exception, and any other result leaves the new object
            ' unfilled.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' lRow defaults to 0, so callers that fetch by ID read the first returned row,
                    ' while GetPreInvoiceSubLines passes each row index in turn.
                    With dtsDataset.Tables(0).Rows(lRow)
                        Populate_FMS_PreInvoiceSublines.ID = .Item("ID") 'as long
                        Populate_FMS_PreInvoiceSublines.PreInvoiceLineID = .Item("PreInvoiceLineID") 'as long
                        Populate_FMS_PreInvoiceSublines.LineID = .Item("LineID") 'as long
                        ' Text columns go through ToString, so a DBNull value arrives as an empty
                        ' string. The ID and numeric columns are assigned directly, without a
                        ' conversion call.
                        Populate_FMS_PreInvoiceSublines.TextField1 = .Item("TextField1").ToString
                        Populate_FMS_PreInvoiceSublines.TextField2 = .Item("TextField2").ToString
                        Populate_FMS_PreInvoiceSublines.TextField3 = .Item("TextField3").ToString
                        Populate_FMS_PreInvoiceSublines.TextField4 = .Item("TextField4").ToString
                        Populate_FMS_PreInvoiceSublines.TextField5 = .Item("TextField5").ToString
                        Populate_FMS_PreInvoiceSublines.NumField1 = .Item("NumField1") 'as double
                        Populate_FMS_PreInvoiceSublines.NumField2 = .Item("NumField2") 'as double
                        Populate_FMS_PreInvoiceSublines.NumField3 = .Item("NumField3") 'as double
                        Populate_FMS_PreInvoiceSublines.NumField4 = .Item("NumField4") 'as double
                        Populate_FMS_PreInvoiceSublines.NumField5 = .Item("NumField5") 'as double
                        Populate_FMS_PreInvoiceSublines.NumField6 = .Item("NumField6") 'as double
                        Populate_FMS_PreInvoiceSublines.NumField7 = .Item("NumField7") 'as double
                        Populate_FMS_PreInvoiceSublines.DocumentLineID = .Item("DocumentLineID") 'as long

                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            ' Any exception while reading columns is reported here. The object, possibly filled
            ' only up to the failing column, is still returned.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing FMS_PreInvoiceSublines
    ''' </summary>
    ''' <returns>Returns wheter it succeeded or not</returns>
    Public Shared Function UpdateFMS_PreInvoiceSublines(ByVal typFMS_PreInvoiceSublines As cls_FMS_PreInvoiceSublines, ByVal typConnection As clsConnectionVars) As Boolean
        ' Defaults to False, so both the connector-failure branch and the exception path return
        ' False.
        UpdateFMS_PreInvoiceSublines = False
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_Update_FMS_PreInvoiceSublines(typFMS_PreInvoiceSublines, typConnection)
            ' A False from ExecSQL is reported using the connector's last error exception, and the
            ' result stays False.
            If typConnection.dbcConnector.ExecSQL(sSQLString) Then
                UpdateFMS_PreInvoiceSublines = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new FMS_PreInvoiceSublines
    ''' </summary>
    ''' <returns>Returns wheter it succeeded or not</returns>
    Public Shared Function InsertFMS_PreInvoiceSublines(ByVal typFMS_PreInvoiceSublines As cls_FMS_PreInvoiceSublines, ByVal typConnection As clsConnectionVars) As Boolean
        ' Same flow as UpdateFMS_PreInvoiceSublines but with the INSERT builder. Unlike
        ' SavePreInvoiceSubLines, it keeps the object's PreInvoiceLineID and LineID as given and
        ' calls ExecSQL rather than ExecTransaction.
        InsertFMS_PreInvoiceSublines = False
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_Insert_FMS_PreInvoiceSublines(typFMS_PreInvoiceSublines, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQLString) Then
                InsertFMS_PreInvoiceSublines = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the SQL String to insert a new FMS_PreInvoiceSublines
    ''' </summary>
    ''' <returns>Returns the SQL string</returns>
    Public Shared Function GetSQL_Insert_FMS_PreInvoiceSublines(ByVal typFMS_PreInvoiceSublines As cls_FMS_PreInvoiceSublines, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_FMS_PreInvoiceSublines = ""
        Try
            With typFMS_PreInvoiceSublines
                ' The column list and the VALUES list must stay in the same order, with fifteen
                ' entries each and ID not supplied, because the statement is positional. A new
                ' column has to be added at the same place in both lists.
                GetSQL_Insert_FMS_PreInvoiceSublines = " INSERT INTO [FMS_PreInvoiceSublines] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= " ( "
                GetSQL_Insert_FMS_PreInvoiceSublines &= "  [PreInvoiceLineID] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [LineID] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [TextField1] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [TextField2] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [TextField3] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [TextField4] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [TextField5] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [NumField1] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [NumField2] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [NumField3] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [NumField4] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [NumField5] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [NumField6] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [NumField7] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", [DocumentLineID] "
                GetSQL_Insert_FMS_PreInvoiceSublines &= " ) "
                GetSQL_Insert_FMS_PreInvoiceSublines &= " VALUES "
                GetSQL_Insert_FMS_PreInvoiceSublines &= " ( "
                ' ID-type values are concatenated directly as numbers. The five text values go
                ' through the connector's Str2SQL before being placed in the statement.
                GetSQL_Insert_FMS_PreInvoiceSublines &= "  " & .PreInvoiceLineID
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .LineID
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
                ' Doubles are formatted with the invariant culture so the decimal separator is a
                ' period. For example, 1234.5 is written as 1234.5 even where the machine's
                ' culture would give 1234,5, which would be read as two separate values and break
                ' the column count.
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .NumField1.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .NumField2.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .NumField3.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .NumField4.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .NumField5.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .NumField6.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .NumField7.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_PreInvoiceSublines &= ", " & .DocumentLineID
                GetSQL_Insert_FMS_PreInvoiceSublines &= " ) "
            End With
        Catch ex As Exception
            ' On failure the builder returns an EXEC LogCriticalError statement carrying the
            ' method name. A caller that executes the result therefore runs that statement instead
            ' of a partly built INSERT.
            GetSQL_Insert_FMS_PreInvoiceSublines = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the SQL String to update a existing FMS_PreInvoiceSublines
    ''' </summary>
    ''' <returns>Returns the SQL string</returns>
    Public Shared Function GetSQL_Update_FMS_PreInvoiceSublines(ByVal typFMS_PreInvoiceSublines As cls_FMS_PreInvoiceSublines, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FMS_PreInvoiceSublines = ""
        Try
            With typFMS_PreInvoiceSublines
                ' Rewrites every column except ID from the object's current values and selects the
                ' row by ID alone. The object should therefore be fully loaded, for instance
                ' through GetFMS_PreInvoiceSublines, before it is changed and passed here.
                GetSQL_Update_FMS_PreInvoiceSublines = " UPDATE [FMS_PreInvoiceSublines] "
                GetSQL_Update_FMS_PreInvoiceSublines &= " SET "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [PreInvoiceLineID] = " & .PreInvoiceLineID & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [LineID] = " & .LineID & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [NumField1] = " & .NumField1.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [NumField2] = " & .NumField2.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [NumField3] = " & .NumField3.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [NumField4] = " & .NumField4.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [NumField5] = " & .NumField5.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [NumField6] = " & .NumField6.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [NumField7] = " & .NumField7.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",  "
                ' The last SET item has no trailing comma and the WHERE follows it directly. For
                ' ID 42 the statement ends with [DocumentLineID] = <value> WHERE [ID] = 42.
                GetSQL_Update_FMS_PreInvoiceSublines &= " [DocumentLineID] = " & .DocumentLineID & "  "
                GetSQL_Update_FMS_PreInvoiceSublines &= " WHERE "
                GetSQL_Update_FMS_PreInvoiceSublines &= " [ID] "
                GetSQL_Update_FMS_PreInvoiceSublines &= " = "
                GetSQL_Update_FMS_PreInvoiceSublines &= .ID
            End With
        Catch ex As Exception
            ' Same fallback as the INSERT builder: the returned statement logs the method name
            ' instead of running a partial UPDATE.
            GetSQL_Update_FMS_PreInvoiceSublines = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Gets the SQL String to update a existing FMS_PreInvoiceSublines
    ''' </summary>
    ''' <returns>Returns the SQL string</returns>
    Public Shared Function GetSQL_Update_FMS_PreInvoiceSublines_NonML(ByVal typFMS_PreInvoiceSublines As cls_FMS_PreInvoiceSublines, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FMS_PreInvoiceSublines_NonML = ""
        Try
            With typFMS_PreInvoiceSublines
                ' Same UPDATE as GetSQL_Update_FMS_PreInvoiceSublines except that the five text
                ' fields are left out of the SET list. Their stored values stay unchanged, while
                ' the IDs, LineID and numeric fields are overwritten.
                GetSQL_Update_FMS_PreInvoiceSublines_NonML = " UPDATE [FMS_PreInvoiceSublines] "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " SET "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [PreInvoiceLineID] = " & .PreInvoiceLineID & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [LineID] = " & .LineID & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [NumField1] = " & .NumField1.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [NumField2] = " & .NumField2.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [NumField3] = " & .NumField3.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [NumField4] = " & .NumField4.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [NumField5] = " & .NumField5.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [NumField6] = " & .NumField6.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [NumField7] = " & .NumField7.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",  "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [DocumentLineID] = " & .DocumentLineID & "  "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " WHERE "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " [ID] "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= " = "
                GetSQL_Update_FMS_PreInvoiceSublines_NonML &= .ID
            End With
        Catch ex As Exception
            ' On failure returns the LogCriticalError statement with this method's name, as the
            ' other builders do.
            GetSQL_Update_FMS_PreInvoiceSublines_NonML = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes the sublines of a whole pre-invoice header rather than of one line. The subquery
    ''' joins each subline to its parent line and keeps those whose line has the given
    ''' PreInvoiceHeaderID, so header 7 deletes every subline under every line of header 7.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PreInvoiceSublines(ByVal lPreInvoiceHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_FMS_PreInvoiceSublines = ""
        Try
            ' The vbNewLine breaks act as whitespace in the SQL and do not change the statement.
            GetSQL_Delete_FMS_PreInvoiceSublines = "DELETE FROM [FMS_PreInvoiceSublines] " & vbNewLine
            GetSQL_Delete_FMS_PreInvoiceSublines &= "WHERE ID IN (" & vbNewLine
            GetSQL_Delete_FMS_PreInvoiceSublines &= "SELECT [FMS_PreInvoiceSublines].[ID] FROM [FMS_PreInvoiceSublines] " & vbNewLine
            GetSQL_Delete_FMS_PreInvoiceSublines &= "INNER JOIN [FMS_PreInvoiceLines] ON" & vbNewLine
            GetSQL_Delete_FMS_PreInvoiceSublines &= "[FMS_PreInvoiceLines].[ID] = [FMS_PreinvoiceSubLines].[PreInvoiceLineID] " & vbNewLine
            GetSQL_Delete_FMS_PreInvoiceSublines &= "WHERE " & vbNewLine
            GetSQL_Delete_FMS_PreInvoiceSublines &= "[FMS_PreInvoiceLines].[PreInvoiceHeaderID] = " & lPreInvoiceHeaderID & ")" & vbNewLine

        Catch ex As Exception
            ' On failure returns the LogCriticalError statement so a caller does not execute a
            ' partial DELETE.
            GetSQL_Delete_FMS_PreInvoiceSublines = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the SQL String to select a FMS_PreInvoiceSublines (all fields)
    ''' </summary>
    ''' <param name="sCondition">Can be used to give a "WHERE... ORDER..." clause</param>
    ''' <returns>Returns the SQL string</returns>
    Public Shared Function GetSQL_FMS_PreInvoiceSublines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_FMS_PreInvoiceSublines = ""
        Try
            GetSQL_FMS_PreInvoiceSublines = " SELECT "
            GetSQL_FMS_PreInvoiceSublines &= "  [ID] "
            GetSQL_FMS_PreInvoiceSublines &= ", [PreInvoiceLineID] "
            GetSQL_FMS_PreInvoiceSublines &= ", [LineID] "
            GetSQL_FMS_PreInvoiceSublines &= ", [TextField1] "
            GetSQL_FMS_PreInvoiceSublines &= ", [TextField2] "
            GetSQL_FMS_PreInvoiceSublines &= ", [TextField3] "
            GetSQL_FMS_PreInvoiceSublines &= ", [TextField4] "
            GetSQL_FMS_PreInvoiceSublines &= ", [TextField5] "
            GetSQL_FMS_PreInvoiceSublines &= ", [NumField1] "
            GetSQL_FMS_PreInvoiceSublines &= ", [NumField2] "
            GetSQL_FMS_PreInvoiceSublines &= ", [NumField3] "
            GetSQL_FMS_PreInvoiceSublines &= ", [NumField4] "
            GetSQL_FMS_PreInvoiceSublines &= ", [NumField5] "
            GetSQL_FMS_PreInvoiceSublines &= ", [NumField6] "
            GetSQL_FMS_PreInvoiceSublines &= ", [NumField7] "
            GetSQL_FMS_PreInvoiceSublines &= ", [DocumentLineID] "
            GetSQL_FMS_PreInvoiceSublines &= " FROM [FMS_PreInvoiceSublines] "
            ' sCondition is appended unchanged after the FROM text, which already ends with a
            ' space, so it can start directly with WHERE or ORDER BY. With the default empty
            ' string every row of the table is selected.
            GetSQL_FMS_PreInvoiceSublines &= sCondition
        Catch ex As Exception
            ' On failure returns the LogCriticalError statement, which a caller passing the result
            ' to GetDataSet would run in place of the SELECT.
            GetSQL_FMS_PreInvoiceSublines = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''Gets the selected FMS_PreInvoiceSublines corresponding to the given id
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceSublines(ByVal lFMS_PreInvoiceSublinesID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceSublines
        GetFMS_PreInvoiceSublines = New cls_FMS_PreInvoiceSublines
        Try
            ' Delegates to the search-clause overload with a WHERE on ID. For ID 15 the clause is
            ' " WHERE [ID] = 15".
            GetFMS_PreInvoiceSublines = GetFMS_PreInvoiceSublines(" WHERE [ID] = " & lFMS_PreInvoiceSublinesID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the Selected FMS_PreInvoiceSublines corresponding to the given search clause
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceSublines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceSublines

        GetFMS_PreInvoiceSublines = New cls_FMS_PreInvoiceSublines
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_PreInvoiceSublines(typConnection, sSearchClause)

            ' Only the first row of the result is mapped, because Populate_FMS_PreInvoiceSublines
            ' is called with its default row 0. A clause matching several rows returns just the
            ' first one, in whatever order the query yields.
            GetFMS_PreInvoiceSublines = Populate_FMS_PreInvoiceSublines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets all FMS_PreInvoiceSublines of the given pre-invoice line
    ''' </summary>
    ''' <param name="lPreInvoiceLineID">The pre-invoice line to get the sublines of</param>
    ''' <returns>Array of FMS_PreInvoiceSublines of the given pre-invoice line</returns>
    Public Shared Function GetPreInvoiceSubLines(ByVal lPreInvoiceLineID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceSublines()
        ' Starts as an empty array, so the function returns zero elements, not Nothing, when no
        ' row is found or the connector reports an error. Rows gathered before an exception are
        ' still returned.
        Dim typSublines As cls_FMS_PreInvoiceSublines() = New cls_FMS_PreInvoiceSublines() {} 'make sure that it is clear (or initiate it)
        Try
            Dim sSQL As String = ""

            ' Selects by the parent line ID with no ORDER BY, so elements follow the order the
            ' database returns rather than a guaranteed LineID order.
            sSQL = GetSQL_FMS_PreInvoiceSublines(typConnection, " WHERE [PreInvoiceLineID] = " & lPreInvoiceLineID)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)


            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    For iTempCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        ' Grows the array by one per row. Length + 1 - 1 is the new upper bound,
                        ' so with three rows the length goes 1, 2, 3, and each new element lands
                        ' in the last slot.
                        ReDim Preserve typSublines(typSublines.Length + 1 - 1)
                        ' Each row is mapped by index through Populate_FMS_PreInvoiceSublines,
                        ' which checks DatasetIsEmpty again on the same dataset for every row.
                        typSublines(typSublines.Length - 1) = Populate_FMS_PreInvoiceSublines(dtsData, typConnection, iTempCount)
                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSublines
    End Function

End Class
