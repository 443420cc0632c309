' Stores and reads pre-invoice lines in the FMS_PreInvoiceLines table by building SQL text from
' cls_FMS_PreInvoiceLines objects and running it through the connector held in clsConnectionVars.
' Saving goes from header to lines to sublines. SavePreInvoiceLines stamps each line with its
' header ID and a position-based LineID, inserts it, then passes the connector's Identity to
' clsPreInvoiceSubline so that line's sublines can be saved. Reading runs the other way:
' GetSQL_FMS_PreInvoiceLines builds the SELECT, Populate_FMS_PreInvoiceLines maps one DataSet row
' to an object, and GetPreInvoiceLines repeats that for each row and attaches each line's
' sublines. Failures go to chlHandler.Err_Handler and come back as False, an empty array, a
' default object or a LogCriticalError statement instead of being thrown.
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Reflection
Imports System.Data.SqlClient
''' <summary>
''' Every member is Shared, so callers use the class without creating an instance, and all state
''' arrives through the parameters.
''' </summary>
Public Class clsPreInvoiceLines
    ''' <summary>
    ''' Writes the header's lines in array order and stops at the first failed insert or subline
    ''' save, returning False. The header's ID must already be set, because it is copied into each
    ''' line. An empty InvoiceLines array runs the loop zero times (0 To -1), so the result stays
    ''' False even though nothing failed.
    ''' </summary>
    Public Shared Function SavePreInvoiceLines(ByVal typInvoice As cls_FMS_PreInvoiceHeader, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim lPreInvoiceLine As Long
            With typConnection.dbcConnector
                For i As Integer = 0 To typInvoice.InvoiceLines.Length - 1
                    With typInvoice.InvoiceLines(i)
                        ' These assignments change the caller's own line objects. LineID is
                        ' renumbered from array position, so index 0 becomes 1 and index 2 becomes
                        ' 3, whatever LineID held before.
                        .PreInvoiceHeaderID = typInvoice.ID
                        .LineID = i + 1
                    End With
                    ' The insert text is built after the stamping above, so the new header ID and
                    ' LineID appear in its VALUES list.
                    sSQL = GetSQL_Insert_FMS_PreInvoiceLines(typInvoice.InvoiceLines(i), typConnection)
                    ' This path uses ExecTransaction, while InsertFMS_PreInvoiceLines uses
                    ' ExecSQL. Only its Boolean result decides whether the loop continues.
                    bResult = .ExecTransaction(sSQL)
                    If bResult = False Then
                        Exit For
                    End If
                    ' Identity is read right after this line's insert and before the subline call,
                    ' which may run more statements on the same connector. The value read is the
                    ' parent key handed to the sublines, so this order must be kept.
                    lPreInvoiceLine = .Identity
                    ' A failure anywhere in this line's sublines stops the loop, so later lines
                    ' are not inserted.
                    bResult = clsPreInvoiceSubline.SavePreInvoiceSubLines(typInvoice.InvoiceLines(i), lPreInvoiceLine, typConnection)
                    If bResult = False Then
                        Exit For
                    End If
                Next


            End With
        Catch ex As Exception
            ' An exception, for example from a Nothing InvoiceLines array, is reported and turned
            ' into a False result.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Maps row lRow of the first table into a new object; the default lRow of 0 reads the first
    ''' row. On an empty dataset or an error the caller gets the freshly constructed default object,
    ''' so the return value alone does not show whether a row was found.
    ''' </summary>
    Public Shared Function Populate_FMS_PreInvoiceLines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_PreInvoiceLines
        Dim typObject As New cls_FMS_PreInvoiceLines
        Try
            ' DatasetIsEmpty gives three outcomes. Only False, meaning rows exist, leads to
            ' reading a row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' No rows: nothing is assigned and the default object is returned.
                Case TrueFalseErrorType.True

                ' The connector's stored exception is reported, and the default object is still
                ' returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' lRow must be below Rows.Count. An out-of-range index raises an exception
                    ' before any field is set, and the Catch below reports it.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Numeric and flag columns are assigned without a DBNull check. A null in
                        ' any of them raises a conversion error partway through, leaving earlier
                        ' fields set and later ones at their defaults.
                        typObject.ID = .Item("ID")
                        typObject.PreInvoiceHeaderID = .Item("PreInvoiceHeaderID")
                        typObject.Qty = .Item("Qty")
                        typObject.Amount = .Item("Amount")
                        typObject.LineID = .Item("LineID")
                        ' ToString turns DBNull into an empty string, so the Notes and TextField
                        ' columns cannot fail on a null.
                        typObject.Notes = .Item("Notes").ToString()
                        typObject.TextField1 = .Item("TextField1").ToString()
                        typObject.TextField2 = .Item("TextField2").ToString()
                        typObject.TextField3 = .Item("TextField3").ToString()
                        typObject.TextField4 = .Item("TextField4").ToString()
                        typObject.TextField5 = .Item("TextField5").ToString()
                        typObject.TextField6 = .Item("TextField6").ToString()
                        typObject.TextField7 = .Item("TextField7").ToString()
                        typObject.TextField8 = .Item("TextField8").ToString()
                        typObject.TextField9 = .Item("TextField9").ToString()
                        typObject.TextField10 = .Item("TextField10").ToString()
                        typObject.TextField11 = .Item("TextField11").ToString()
                        typObject.TextField12 = .Item("TextField12").ToString()
                        typObject.TextField13 = .Item("TextField13").ToString()
                        typObject.TextField14 = .Item("TextField14").ToString()
                        typObject.TextField15 = .Item("TextField15").ToString()
                        typObject.NumField1 = .Item("NumField1")
                        typObject.NumField2 = .Item("NumField2")
                        typObject.NumField3 = .Item("NumField3")
                        typObject.NumField4 = .Item("NumField4")
                        typObject.NumField5 = .Item("NumField5")
                        typObject.NumField6 = .Item("NumField6")
                        typObject.NumField7 = .Item("NumField7")
                        typObject.NumField8 = .Item("NumField8")
                        typObject.NumField9 = .Item("NumField9")
                        typObject.NumField10 = .Item("NumField10")
                        typObject.FlagField1 = .Item("FlagField1")
                        typObject.FlagField2 = .Item("FlagField2")
                        typObject.FlagField3 = .Item("FlagField3")
                        ' Each date is assigned only when the column holds a value. Otherwise the
                        ' property keeps whatever the new object started with.
                        If Not IsDBNull(.Item("DateField1")) Then
                            typObject.DateField1 = .Item("DateField1")
                        End If
                        If Not IsDBNull(.Item("DateField2")) Then
                            typObject.DateField2 = .Item("DateField2")
                        End If
                    End With
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typObject
    End Function
    ''' <summary>
    ''' Updates the row with the object's ID using ExecSQL. The result is True only when ExecSQL
    ''' reports success. On failure, the connector's stored exception is passed to the handler.
    ''' </summary>
    Public Shared Function UpdateFMS_PreInvoiceLines(ByVal typFMS_PreInvoiceLines As cls_FMS_PreInvoiceLines, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If building the statement failed, sSQL holds the LogCriticalError call. That call is
            ' then executed in place of the update, and the result reflects that run.
            sSQL = GetSQL_Update_FMS_PreInvoiceLines(typFMS_PreInvoiceLines, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function


    ''' <summary>
    ''' Inserts one line on its own. Unlike SavePreInvoiceLines, it does not set PreInvoiceHeaderID
    ''' or LineID, does not read Identity and saves no sublines. The caller must fill those values
    ''' first.
    ''' </summary>
    Public Shared Function InsertFMS_PreInvoiceLines(ByVal typFMS_PreInvoiceLines As cls_FMS_PreInvoiceLines, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The same builder as the batch save is used, so both paths write exactly the same
            ' column set.
            sSQL = GetSQL_Insert_FMS_PreInvoiceLines(typFMS_PreInvoiceLines, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Builds one INSERT statement as text. The column list and the VALUES list must stay in the
    ''' same order, one entry for one entry. ID is left out; SavePreInvoiceLines reads the generated
    ''' key back through Identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_PreInvoiceLines(ByVal typFMS_PreInvoiceLines As cls_FMS_PreInvoiceLines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_PreInvoiceLines
                sSQL = " INSERT INTO [FMS_PreInvoiceLines] "
                sSQL += " ( "
                sSQL += "  [PreInvoiceHeaderID] "
                sSQL += ", [Qty] "
                sSQL += ", [Amount] "
                sSQL += ", [LineID] "
                sSQL += ", [Notes] "
                sSQL += ", [TextField1] "
                sSQL += ", [TextField2] "
                sSQL += ", [TextField3] "
                sSQL += ", [TextField4] "
                sSQL += ", [TextField5] "
                sSQL += ", [TextField6] "
                sSQL += ", [TextField7] "
                sSQL += ", [TextField8] "
                sSQL += ", [TextField9] "
                sSQL += ", [TextField10] "
                sSQL += ", [TextField11] "
                sSQL += ", [TextField12] "
                sSQL += ", [TextField13] "
                sSQL += ", [TextField14] "
                sSQL += ", [TextField15] "
                sSQL += ", [NumField1] "
                sSQL += ", [NumField2] "
                sSQL += ", [NumField3] "
                sSQL += ", [NumField4] "
                sSQL += ", [NumField5] "
                sSQL += ", [NumField6] "
                sSQL += ", [NumField7] "
                sSQL += ", [NumField8] "
                sSQL += ", [NumField9] "
                sSQL += ", [NumField10] "
                sSQL += ", [FlagField1] "
                sSQL += ", [FlagField2] "
                sSQL += ", [FlagField3] "
                sSQL += ", [DateField1] "
                sSQL += ", [DateField2] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Numeric values are joined unquoted using VB's default string conversion. For
                ' example, Qty 3 and Amount 12.5 add ", 3, 12.5".
                sSQL += "  " & .PreInvoiceHeaderID
                sSQL += ", " & .Qty
                sSQL += ", " & .Amount
                sSQL += ", " & .LineID
                ' Text values go through Str2SQL and dates through Date2SQL, so their SQL form
                ' comes from the connector rather than from this class.
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField6)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField7)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField8)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField9)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField10)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField11)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField12)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField13)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField14)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField15)
                sSQL += ", " & .NumField1
                sSQL += ", " & .NumField2
                sSQL += ", " & .NumField3
                sSQL += ", " & .NumField4
                sSQL += ", " & .NumField5
                sSQL += ", " & .NumField6
                sSQL += ", " & .NumField7
                sSQL += ", " & .NumField8
                sSQL += ", " & .NumField9
                sSQL += ", " & .NumField10
                ' Flag values are appended as their plain string form with no quoting or
                ' conversion helper.
                sSQL += ", " & .FlagField1
                sSQL += ", " & .FlagField2
                sSQL += ", " & .FlagField3
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the method returns a statement such as EXEC LogCriticalError
            ' 'GetSQL_Insert_FMS_PreInvoiceLines' instead of an empty string. Callers that execute
            ' the result then log the error rather than insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE that sets every column except ID and matches on ID. Each SET item ends with
    ''' ", " except DateField2, which keeps the list valid right before WHERE. A column added here
    ''' needs its comma placed the same way.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PreInvoiceLines(ByVal typFMS_PreInvoiceLines As cls_FMS_PreInvoiceLines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_PreInvoiceLines
                sSQL = " UPDATE [FMS_PreInvoiceLines] "
                sSQL += " SET "
                sSQL += " [PreInvoiceHeaderID] = " & .PreInvoiceHeaderID & ", "
                sSQL += " [Qty] = " & .Qty & ", "
                sSQL += " [Amount] = " & .Amount & ", "
                sSQL += " [LineID] = " & .LineID & ", "
                sSQL += " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                sSQL += " [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ", "
                sSQL += " [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ", "
                sSQL += " [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ", "
                sSQL += " [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4) & ", "
                sSQL += " [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5) & ", "
                sSQL += " [TextField6] = " & typConnection.dbcConnector.Str2SQL(.TextField6) & ", "
                sSQL += " [TextField7] = " & typConnection.dbcConnector.Str2SQL(.TextField7) & ", "
                sSQL += " [TextField8] = " & typConnection.dbcConnector.Str2SQL(.TextField8) & ", "
                sSQL += " [TextField9] = " & typConnection.dbcConnector.Str2SQL(.TextField9) & ", "
                sSQL += " [TextField10] = " & typConnection.dbcConnector.Str2SQL(.TextField10) & ", "
                sSQL += " [TextField11] = " & typConnection.dbcConnector.Str2SQL(.TextField11) & ", "
                sSQL += " [TextField12] = " & typConnection.dbcConnector.Str2SQL(.TextField12) & ", "
                sSQL += " [TextField13] = " & typConnection.dbcConnector.Str2SQL(.TextField13) & ", "
                sSQL += " [TextField14] = " & typConnection.dbcConnector.Str2SQL(.TextField14) & ", "
                sSQL += " [TextField15] = " & typConnection.dbcConnector.Str2SQL(.TextField15) & ", "
                sSQL += " [NumField1] = " & .NumField1 & ", "
                sSQL += " [NumField2] = " & .NumField2 & ", "
                sSQL += " [NumField3] = " & .NumField3 & ", "
                sSQL += " [NumField4] = " & .NumField4 & ", "
                sSQL += " [NumField5] = " & .NumField5 & ", "
                sSQL += " [NumField6] = " & .NumField6 & ", "
                sSQL += " [NumField7] = " & .NumField7 & ", "
                sSQL += " [NumField8] = " & .NumField8 & ", "
                sSQL += " [NumField9] = " & .NumField9 & ", "
                sSQL += " [NumField10] = " & .NumField10 & ", "
                sSQL += " [FlagField1] = " & .FlagField1 & ", "
                sSQL += " [FlagField2] = " & .FlagField2 & ", "
                sSQL += " [FlagField3] = " & .FlagField3 & ", "
                ' The trailing comma here is needed because DateField2 follows. DateField2 is the
                ' only item ending with a plain space.
                sSQL += " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
                sSQL += " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The ID is appended unquoted. An object that was never loaded keeps its default
                ' ID, and the statement targets that value.
                sSQL &= .ID

            End With
        Catch ex As Exception
            ' This uses the same LogCriticalError fallback as the insert builder, with this
            ' method's name inside the quotes.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_FMS_PreInvoiceLines, but Notes and TextField1 to TextField15
    ''' are left out, so those stored columns keep their current values. The comma rule before WHERE
    ''' is the same.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PreInvoiceLines_NonML(ByVal typFMS_PreInvoiceLines As cls_FMS_PreInvoiceLines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_PreInvoiceLines
                sSQL = " UPDATE [FMS_PreInvoiceLines] "
                sSQL += " SET "
                sSQL += " [PreInvoiceHeaderID] = " & .PreInvoiceHeaderID & ", "
                sSQL += " [Qty] = " & .Qty & ", "
                sSQL += " [Amount] = " & .Amount & ", "
                sSQL += " [LineID] = " & .LineID & ", "
                sSQL += " [NumField1] = " & .NumField1 & ", "
                sSQL += " [NumField2] = " & .NumField2 & ", "
                sSQL += " [NumField3] = " & .NumField3 & ", "
                sSQL += " [NumField4] = " & .NumField4 & ", "
                sSQL += " [NumField5] = " & .NumField5 & ", "
                sSQL += " [NumField6] = " & .NumField6 & ", "
                sSQL += " [NumField7] = " & .NumField7 & ", "
                sSQL += " [NumField8] = " & .NumField8 & ", "
                sSQL += " [NumField9] = " & .NumField9 & ", "
                sSQL += " [NumField10] = " & .NumField10 & ", "
                sSQL += " [FlagField1] = " & .FlagField1 & ", "
                sSQL += " [FlagField2] = " & .FlagField2 & ", "
                sSQL += " [FlagField3] = " & .FlagField3 & ", "
                ' DateField1 keeps its trailing comma and DateField2 ends with a space, matching
                ' the full update.
                sSQL += " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
                sSQL += " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Deletes a single line by its ID. Only the object's ID is read; all other fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PreInvoiceLines(ByVal typFMS_PreInvoiceLines As cls_FMS_PreInvoiceLines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_PreInvoiceLines] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typFMS_PreInvoiceLines.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' This overload deletes every line of one header in a single statement by matching
    ''' PreInvoiceHeaderID. The vbCrLf breaks only affect how the text is laid out. Sublines are not
    ''' touched here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PreInvoiceLines(ByVal lPreInvoiceHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_PreInvoiceLines] " & vbCrLf
            sSQL += " WHERE " & vbCrLf
            sSQL += " [PreInvoiceHeaderID] = " & lPreInvoiceHeaderID & vbCrLf

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the SELECT for every stored column. sCondition is appended verbatim right after
    ''' FROM, so it must carry its own leading space and keyword, for example " WHERE [ID] = 5".
    ''' With the default empty string, the statement reads all rows.
    ''' </summary>
    Public Shared Function GetSQL_FMS_PreInvoiceLines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [PreInvoiceHeaderID] "
            sSQL += ", [Qty] "
            sSQL += ", [Amount] "
            sSQL += ", [LineID] "
            sSQL += ", [Notes] "
            sSQL += ", [TextField1] "
            sSQL += ", [TextField2] "
            sSQL += ", [TextField3] "
            sSQL += ", [TextField4] "
            sSQL += ", [TextField5] "
            sSQL += ", [TextField6] "
            sSQL += ", [TextField7] "
            sSQL += ", [TextField8] "
            sSQL += ", [TextField9] "
            sSQL += ", [TextField10] "
            sSQL += ", [TextField11] "
            sSQL += ", [TextField12] "
            sSQL += ", [TextField13] "
            sSQL += ", [TextField14] "
            sSQL += ", [TextField15] "
            sSQL += ", [NumField1] "
            sSQL += ", [NumField2] "
            sSQL += ", [NumField3] "
            sSQL += ", [NumField4] "
            sSQL += ", [NumField5] "
            sSQL += ", [NumField6] "
            sSQL += ", [NumField7] "
            sSQL += ", [NumField8] "
            sSQL += ", [NumField9] "
            sSQL += ", [NumField10] "
            sSQL += ", [FlagField1] "
            sSQL += ", [FlagField2] "
            sSQL += ", [FlagField3] "
            sSQL += ", [DateField1] "
            ' These column names must match the names Populate_FMS_PreInvoiceLines reads by key. A
            ' column dropped here makes that lookup throw.
            sSQL += ", [DateField2] "
            sSQL += " FROM [FMS_PreInvoiceLines] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Loads all lines of one header, each with its sublines. An empty array, not Nothing, comes
    ''' back when there are no rows, on a reported error or on an exception, so callers can read
    ''' Length without a null check.
    ''' </summary>
    Public Shared Function GetPreInvoiceLines(ByVal lPreInvoiceHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceLines()
        Dim arrResult() As cls_FMS_PreInvoiceLines = {}

        Try
            Dim sSQL As String = ""
            ' The header ID is placed into a WHERE clause that the SELECT builder appends after
            ' FROM.
            sSQL = GetSQL_FMS_PreInvoiceLines(typConnection, " WHERE [PreInvoiceHeaderID] = " & lPreInvoiceHeaderID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' The array grows by one element per row. On the first pass Length is 0,
                        ' so ReDim (0 To 0) gives length 1 and the new line goes to index 0.
                        ReDim Preserve arrResult(0 To arrResult.Length)
                        ' Row index i is passed so Populate reads this row rather than the first
                        ' one.
                        arrResult(arrResult.Length - 1) = Populate_FMS_PreInvoiceLines(dtsDataset, typConnection, i)
                        With arrResult(arrResult.Length - 1)
                            ' A separate subline query runs for each line, keyed by the ID that
                            ' Populate just filled. A line whose ID failed to populate queries
                            ' with the default ID.
                            .InvoiceSublines = clsPreInvoiceSubline.GetPreInvoiceSubLines(.ID, typConnection)
                        End With
                    Next
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return arrResult
    End Function


    ''' <summary>
    ''' Loads one line by primary key by delegating to the string overload with a WHERE [ID] clause.
    ''' Sublines are not loaded.
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceLines(ByVal lFMS_PreInvoiceLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceLines
        Dim typObject As New cls_FMS_PreInvoiceLines
        Try
            typObject = GetFMS_PreInvoiceLines(" WHERE [ID] = " & lFMS_PreInvoiceLinesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typObject
    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only row 0. Extra matching rows are ignored,
    ''' and no match gives the default object. Whatever GetDataSet returns, including on failure, is
    ''' passed to Populate, which handles the empty and error cases.
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceLines
        Dim typObject As New cls_FMS_PreInvoiceLines
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_PreInvoiceLines(typConnection, sSearchClause)

            typObject = Populate_FMS_PreInvoiceLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typObject
    End Function

End Class
