' Maps prompt payment lines between the FMS_PromptPaymentLine table and cls_FMS_PromptPaymentLine
' objects, and builds SQL text for select, insert, update, delete, contra and cheque-style
' queries. The GetSQL functions only return strings. GetPromptPaymentLines runs the select from
' GetSQL_FMS_PromptPaymentLine and turns each row into an object through
' Populate_FMS_PromptPaymentLine. SavePromptPaymentLines runs the delete and insert statements in
' that order. Every method reports exceptions through typConnection.chlHandler.Err_Handler and
' returns rather than rethrowing, so failures come back as blank objects, empty or partial arrays,
' False, or SQL that calls LogCriticalError.
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsPromptPaymentLine

    ''' <summary>
    ''' Builds one line object from row lRow of the first table. An empty dataset gives a new object
    ''' with default field values, and a reported dataset error gives the same blank object.
    ''' Reference and Description use ToString, so a DBNull there becomes an empty string.
    ''' InvoiceDate is skipped when DBNull and keeps its default. The other columns are assigned
    ''' directly, so a DBNull in one of them, or an lRow past the last row, throws. The exception is
    ''' caught and the object comes back filled only up to that column.
    ''' </summary>
    Public Shared Function Populate_FMS_PromptPaymentLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_PromptPaymentLine

        Dim locFMS_PromptPaymentLine As New cls_FMS_PromptPaymentLine

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    Dim datRow As DataRow
                    datRow = dtsDataset.Tables(0).Rows(lRow)
                    locFMS_PromptPaymentLine.ID = datRow("ID")
                    locFMS_PromptPaymentLine.Reference = datRow("Reference").ToString
                    locFMS_PromptPaymentLine.Description = datRow("Description").ToString
                    locFMS_PromptPaymentLine.Amount = datRow("Amount")
                    locFMS_PromptPaymentLine.PromptPaymentID = datRow("PromptPaymentID")
                    If Not IsDBNull(datRow("InvoiceDate")) Then locFMS_PromptPaymentLine.InvoiceDate = datRow("InvoiceDate")
                    locFMS_PromptPaymentLine.GSTAmount = datRow("GSTAmount")
                    locFMS_PromptPaymentLine.BASCategoryID = datRow("BASCategoryID")
                    locFMS_PromptPaymentLine.CategoryID = datRow("CategoryID")

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                                   typConnection.dbcConnector.GetErrorException, _
                                                                   MsgBoxStyle.Critical)
            End Select

        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return locFMS_PromptPaymentLine

    End Function

    ''' <summary>
    ''' Builds an INSERT from the object's fields. ID is not written, so the new row's ID comes from
    ''' the table rather than from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_PromptPaymentLine(ByVal typFMS_PromptPaymentLine As cls_FMS_PromptPaymentLine, ByVal typConnection As clsConnectionVars) As String

        Dim strInsertSQL As String = ""

        Try
            With typFMS_PromptPaymentLine

                strInsertSQL = " INSERT INTO [FMS_PromptPaymentLine] "
                strInsertSQL &= " ( "
                strInsertSQL &= "  [Reference] "
                strInsertSQL &= ", [Description] "
                strInsertSQL &= ", [Amount] "
                strInsertSQL &= ", [PromptPaymentID] "
                strInsertSQL &= ", [InvoiceDate] "
                strInsertSQL &= ", [GSTAmount]"
                strInsertSQL &= ", [BASCategoryID]"
                strInsertSQL &= ", [CategoryID]"
                strInsertSQL &= " ) "
                strInsertSQL &= " VALUES "
                strInsertSQL &= " ( "
                ' Only the text fields and InvoiceDate pass through Str2SQL and Date2SQL; Amount,
                ' GSTAmount and the ID columns are appended as their plain string form.
                strInsertSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Reference)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strInsertSQL &= ", " & .Amount
                strInsertSQL &= ", " & .PromptPaymentID
                strInsertSQL &= ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                strInsertSQL &= ", " & .GSTAmount
                strInsertSQL &= ", " & .BASCategoryID
                strInsertSQL &= ", " & .CategoryID

                strInsertSQL &= " ) "

            End With

        Catch myException As Exception
            ' On failure the caller receives an EXEC of LogCriticalError with this method's name
            ' instead of half-built SQL, so executing the result does not run a partial statement;
            ' the other GetSQL functions follow the same pattern.
            strInsertSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return strInsertSQL

    End Function

    ''' <summary>
    ''' Builds an INSERT ... SELECT that copies every line of payment lOrigPromptPaymentID onto
    ''' payment lNewPaymentID, with Amount and GSTAmount sign-reversed so the new lines offset the
    ''' originals. For example, an original line with Amount 200 and GSTAmount 20 is copied as -200
    ''' and -20 under the new payment. Reference, Description, InvoiceDate and BASCategoryID are
    ''' copied unchanged.
    ''' </summary>
    Public Shared Function GetSQL_CreateContraLines(ByVal lOrigPromptPaymentID As Long, ByVal lNewPaymentID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sInsertSQL As String = ""

        Try
            sInsertSQL = " INSERT INTO [FMS_PromptPaymentLine] "
            sInsertSQL &= " ( "
            sInsertSQL &= "  [Reference] "
            sInsertSQL &= ", [Description] "
            sInsertSQL &= ", [Amount] "
            sInsertSQL &= ", [PromptPaymentID] "
            sInsertSQL &= ", [InvoiceDate] "
            sInsertSQL &= ", [BASCategoryID] "
            sInsertSQL &= ", [GSTAmount]"
            sInsertSQL &= " ) "
            sInsertSQL &= " SELECT "
            sInsertSQL &= "  [Reference] "
            sInsertSQL &= ", [Description] "
            sInsertSQL &= ", [Amount] * -1 "
            ' The new parent ID is a literal in the select list, so every copied row gets it
            ' whatever its source payment was.
            sInsertSQL &= ", " & lNewPaymentID & " AS PromptPaymentID"
            sInsertSQL &= ", [InvoiceDate] "
            sInsertSQL &= ", [BASCategoryID] "
            sInsertSQL &= ", [GSTAmount] * - 1 "
            sInsertSQL &= " FROM [FMS_PromptPaymentLine] WHERE PromptPaymentID = " & lOrigPromptPaymentID

        Catch myException As Exception
            sInsertSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return sInsertSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every listed column of the row whose ID equals the object's
    ''' ID. PromptPaymentID is among the columns, so changing it on the object reassigns the line.
    ''' An ID that matches no row makes the statement change nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PromptPaymentLine(ByVal typFMS_PromptPaymentLine As cls_FMS_PromptPaymentLine, ByVal typConnection As clsConnectionVars) As String

        Dim strUpdateSQL As String = ""

        Try
            With typFMS_PromptPaymentLine

                strUpdateSQL = " UPDATE [FMS_PromptPaymentLine] "
                strUpdateSQL &= " SET "
                strUpdateSQL &= "  [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                strUpdateSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strUpdateSQL &= ", [Amount] = " & .Amount
                strUpdateSQL &= ", [PromptPaymentID] = " & .PromptPaymentID
                strUpdateSQL &= ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                strUpdateSQL &= ", [GSTAmount] = " & .GSTAmount
                strUpdateSQL &= ", [BASCategoryID] = " & .BASCategoryID
                strUpdateSQL &= ", [CategoryID] = " & .CategoryID

                strUpdateSQL &= " WHERE "
                strUpdateSQL &= " [ID] "
                strUpdateSQL &= " = "
                strUpdateSQL &= .ID

            End With

        Catch myException As Exception
            strUpdateSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return strUpdateSQL

    End Function


    ''' <summary>
    ''' Filters on PromptPaymentID, so it removes all lines of one payment rather than a single
    ''' line. SavePromptPaymentLines relies on this to clear a payment before reinserting its lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PromptPaymentLine(lPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strDeleteSQL As String = ""

        Try
            strDeleteSQL = " DELETE FROM [FMS_PromptPaymentLine] WHERE [PromptPaymentID] = " & lPromptPaymentID

        Catch myException As Exception
            strDeleteSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return strDeleteSQL

    End Function

    ''' <summary>
    ''' Builds the base select for lines and adds BASCategory and Taxable columns, whose source
    ''' depends on whether the Taxation module is installed. With it, Param rows of type TAX are
    ''' joined and Taxable is 1 when NumField1 is above 0, else 0. Without it, Param rows of type
    ''' BAS_CATEGORY are joined and Taxable comes from FlagField1. Both are LEFT JOINs, so a line
    ''' with no matching category still appears, with null BASCategory and Taxable.
    ''' </summary>
    Public Shared Function GetSQL_FMS_PromptPaymentLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [FMS_PromptPaymentLine].[ID] "
            strSQL &= ", [FMS_PromptPaymentLine].[Reference] "
            strSQL &= ", [FMS_PromptPaymentLine].[Description] "
            strSQL &= ", [FMS_PromptPaymentLine].[Amount] "
            strSQL &= ", [FMS_PromptPaymentLine].[GSTAmount] "
            strSQL &= ", [FMS_PromptPaymentLine].[PromptPaymentID] "
            strSQL &= ", [FMS_PromptPaymentLine].[InvoiceDate] "
            strSQL &= ", [FMS_PromptPaymentLine].BASCategoryID "
            strSQL &= ", [FMS_PromptPaymentLine].CategoryID "

            If clsModulesInstalled.IsModuleInst(enumICSModules.Taxation, typConnection, False) = True Then
                strSQL &= ", [TAX].Code AS [BASCategory] "
                strSQL &= ", CASE WHEN [TAX].[NumField1] > 0 THEN "
                strSQL &= "      1 "
                strSQL &= "  ELSE "
                strSQL &= "      0 "
                strSQL &= "  END AS [Taxable]"
            Else
                strSQL &= ", [CAT].Code AS [BASCategory] "
                strSQL &= ", [CAT].[FlagField1] AS [Taxable]"
            End If

            strSQL &= " FROM [FMS_PromptPaymentLine] "

            ' Must take the same branch as the column list above, because those columns refer to
            ' the TAX or CAT alias that only this join creates.
            If clsModulesInstalled.IsModuleInst(enumICSModules.Taxation, typConnection, False) = True Then
                strSQL &= " LEFT JOIN Param as TAX ON TAX.ID = [FMS_PromptPaymentLine].BASCategoryID "
                strSQL &= "   AND [TAX].[Param] = 'TAX'"
            Else
                strSQL &= " LEFT JOIN Param as CAT ON CAT.ID = [FMS_PromptPaymentLine].BASCategoryID "
                strSQL &= "   AND [CAT].[Param] = 'BAS_CATEGORY'"
            End If
            ' sCondition is appended after the join with no separator, so it must start with a
            ' space and a clause such as " WHERE PromptPaymentID = 5". The empty default returns
            ' the lines of every payment.
            strSQL &= sCondition

        Catch myException As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Returns one payment's lines as a DataSet with the columns of GetSQL_FMS_PromptPaymentLine.
    ''' Empty and non-empty results both go through gcmlFunction.SetDefault. A dataset error is
    ''' reported, but the dataset is still returned. If GetDataSet throws, dtsData is never assigned
    ''' and Nothing is returned.
    ''' </summary>
    Public Shared Function GetPromptPaymentLinesDataset(ByVal lPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtsData As DataSet

        Dim strSQL As String = ""
        'Get the SQL statement that will filter the table
        strSQL = GetSQL_FMS_PromptPaymentLine(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)

        Try

            'Obtain the dataset
            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case Is = DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                          typConnection.dbcConnector.GetErrorException, _
                                                          MsgBoxStyle.Critical)

                Case Else

                    Call gcmlFunction.SetDefault(dtsData)

            End Select

        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return dtsData

    End Function

    ''' <summary>
    ''' Returns one payment's lines as objects, one per row, in row order.
    ''' </summary>
    Public Shared Function GetPromptPaymentLines(ByVal lPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_PromptPaymentLine()

        GetPromptPaymentLines = {}

        Dim strSQL As String = ""
        ' ReDim to -1 gives a zero-length array, so a dataset error or an exception before the
        ' loop returns an empty array rather than Nothing.
        ReDim GetPromptPaymentLines(-1)

        'Get the SQL statement that will filter the table
        strSQL = GetSQL_FMS_PromptPaymentLine(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)

        Try

            'Obtain the dataset
            Dim dtsData As DataSet
            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case Is = DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                          typConnection.dbcConnector.GetErrorException, _
                                                          MsgBoxStyle.Critical)
                    Exit Function

                Case Else

                    Call gcmlFunction.SetDefault(dtsData)

            End Select

            'Populate the array with the table rows in the DataSet
            Dim lLoop As Integer
            ' The array grows by one slot per row, and each slot is filled from the row with the
            ' same index; for 3 rows it ends with indices 0 to 2. An exception part-way keeps the
            ' slots already filled.
            For lLoop = 0 To dtsData.Tables(0).Rows.Count - 1
                ReDim Preserve GetPromptPaymentLines(lLoop)
                GetPromptPaymentLines.SetValue(Populate_FMS_PromptPaymentLine(dtsData, typConnection, lLoop), lLoop)
            Next lLoop

        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Replaces a payment's stored lines: it deletes every existing line for typPromptPayment.ID,
    ''' then inserts each element of Lines. It returns False as soon as any statement fails, and
    ''' statements already run are not undone by this method.
    ''' </summary>
    Public Shared Function SavePromptPaymentLines(ByVal typPromptPayment As cls_FMS_PromptPayment, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim strSQL As String = ""
            Dim lLoop As Integer

            strSQL = GetSQL_Delete_FMS_PromptPaymentLine(typPromptPayment.ID, typConnection)
            ' The delete has to succeed before any insert; otherwise the inserts would sit beside
            ' the old lines and duplicate them.
            If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then Return False

            ' If Lines is Nothing, reading Length throws after the delete has already run. The
            ' exception is reported and the function returns False.
            For lLoop = 0 To typPromptPayment.Lines.Length - 1
                ' Setting the parent ID before building each insert means lines created for a new
                ' payment, or taken from another one, are saved under this payment.
                typPromptPayment.Lines(lLoop).PromptPaymentID = typPromptPayment.ID

                strSQL = GetSQL_Insert_FMS_PromptPaymentLine(typPromptPayment.Lines(lLoop), typConnection)
                If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then Return False
            Next lLoop

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  ex, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reshapes a payment's lines into cheque-style columns. Reference is blanked and the stored
    ''' reference becomes DocumentNo. OriginalAmount and OpeningBalance keep the stored Amount, and
    ''' AmountPaid is its negation. For example, a line with Amount 80 gives OriginalAmount 80,
    ''' OpeningBalance 80 and AmountPaid -80.
    ''' </summary>
    Public Shared Function GetSQL_AutoChequeLines(ByVal lPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", '' AS Reference "
            sSQL &= ", [Reference] AS DocumentNo "
            sSQL &= ", [Description] "
            sSQL &= ", [Amount] AS OriginalAmount"
            sSQL &= ", [Amount] * -1 AS AmountPaid "
            sSQL &= ", [Amount] AS OpeningBalance"
            sSQL &= ", [PromptPaymentID] "
            sSQL &= ", [InvoiceDate] AS OriginalDate"
            sSQL &= " FROM [FMS_PromptPaymentLine] "

            sSQL &= " WHERE PromptPaymentID = " & lPromptPaymentID

        Catch myException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                  myException, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

End Class
