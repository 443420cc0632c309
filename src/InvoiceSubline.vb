' Maps rows of the FMS_InvoiceSublines table to cls_FMS_InvoiceSublines objects and back by
' building SQL text and running it through the connector held in clsConnectionVars. Reads follow
' one path: a SELECT from GetSQL_FMS_InvoiceSublines goes to the connector's GetDataSet, and
' Populate_FMS_InvoiceSublines copies one DataRow, by column name, into a new object. Writes build
' INSERT or UPDATE text and pass it to ExecSQL. Each method catches its own exceptions, hands them
' to chlHandler.Err_Handler with its own method name, and then returns whatever it holds at that
' point, so callers get a default object, an empty array, False or a fallback string. The import
' supplies the InvariantCulture used when numbers are written into SQL text.
Imports System.Globalization

Public Class InvoiceSubline

    ''' <summary>
    ''' Copies the row at index lRow of the first table into a new object. lRow is narrowed with
    ''' CInt, so it must fit in an Integer and be below the row count. When the dataset has no rows,
    ''' or the check reports an error, the freshly constructed object comes back unfilled. If a
    ''' CType meets a DBNull or an unconvertible value, it throws and the catch reports it, so the
    ''' object keeps only the fields assigned before that column.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceSublines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceSublines
        Dim tempFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
        Dim udtError As DBConnector.TrueFalseErrorType

        Try
            ' Classifies the dataset as error, empty (True) or holding rows (False).
            ' GetInvoiceSubLines calls this method once per row, so the same dataset is checked
            ' again on each call.
            udtError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            'If sql call failed, report error
            Select Case udtError
                Case DBConnector.TrueFalseErrorType.Error
                    ' The connector's stored exception is passed on, because no .NET exception was
                    ' thrown here.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    'do nothing... just means that there were no rows returned in the dataset
                Case DBConnector.TrueFalseErrorType.False
                    ' Note: Do NOT read fields by index. 
                    ' It is a common source of errors when working with the SQL Wildcard (*)
                    ' Read by explicit names always.

                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' ID is read here but never written by the insert; it serves only as the
                        ' WHERE key in the update and delete builders.
                        tempFMS_InvoiceSublines.ID = CType(.Item("ID"), Long)
                        tempFMS_InvoiceSublines.InvoiceLineID = CType(.Item("InvoiceLineID"), Long)
                        tempFMS_InvoiceSublines.LineID = CType(.Item("LineID"), Long)
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' throwing, unlike the CType reads of the numeric columns below.
                        tempFMS_InvoiceSublines.TextField1 = .Item("TextField1").ToString
                        tempFMS_InvoiceSublines.TextField2 = .Item("TextField2").ToString
                        tempFMS_InvoiceSublines.TextField3 = .Item("TextField3").ToString
                        tempFMS_InvoiceSublines.TextField4 = .Item("TextField4").ToString
                        tempFMS_InvoiceSublines.TextField5 = .Item("TextField5").ToString
                        tempFMS_InvoiceSublines.NumField1 = CType(.Item("NumField1"), Double)
                        tempFMS_InvoiceSublines.NumField2 = CType(.Item("NumField2"), Double)
                        tempFMS_InvoiceSublines.NumField3 = CType(.Item("NumField3"), Double)
                        tempFMS_InvoiceSublines.NumField4 = CType(.Item("NumField4"), Double)
                        tempFMS_InvoiceSublines.NumField5 = CType(.Item("NumField5"), Double)
                        tempFMS_InvoiceSublines.NumField6 = CType(.Item("NumField6"), Double)
                        tempFMS_InvoiceSublines.NumField7 = CType(.Item("NumField7"), Double)
                        ' DocumentLineID is converted to Double like the NumField columns and is
                        ' written back with the same invariant formatting.
                        tempFMS_InvoiceSublines.DocumentLineID = CType(.Item("DocumentLineID"), Double)
                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Returned even after an error, so the result alone does not show whether the row was
        ' missing or the read failed.
        Return tempFMS_InvoiceSublines
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL returns True. On a False return the connector's stored
    ''' exception is reported, and thrown exceptions are reported rather than passed to the caller.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOutcome As Boolean = False

        Try
            Dim sSQL As String = ""

            ' If the builder failed, it returns the LogCriticalError EXEC text instead of an
            ' UPDATE, and that text is what ExecSQL runs here.
            sSQL = GetSQL_Update_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bOutcome = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bOutcome
    End Function

    ''' <summary>
    ''' Same flow as UpdateFMS_InvoiceSublines, but with the INSERT text; the object's ID is not
    ''' part of that statement.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOutcome As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bOutcome = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bOutcome
    End Function

    ''' <summary>
    ''' Builds an INSERT that lists fifteen columns and their values in the same order, with ID left
    ''' out of both lists. When a field is added, the column position and the value position must be
    ''' added together to stay in step.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_InvoiceSublines
                sSQL = " INSERT INTO [FMS_InvoiceSublines] "
                sSQL += " ( "
                sSQL += "  [InvoiceLineID] "
                sSQL += ", [LineID] "
                sSQL += ", [TextField1] "
                sSQL += ", [TextField2] "
                sSQL += ", [TextField3] "
                sSQL += ", [TextField4] "
                sSQL += ", [TextField5] "
                sSQL += ", [NumField1] "
                sSQL += ", [NumField2] "
                sSQL += ", [NumField3] "
                sSQL += ", [NumField4] "
                sSQL += ", [NumField5] "
                sSQL += ", [NumField6] "
                sSQL += ", [NumField7] "
                sSQL += ", [DocumentLineID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' The two Long keys carry no decimal separator, so they are joined with & without
                ' the invariant formatting used for the Doubles.
                sSQL += "  " & .InvoiceLineID
                sSQL += ", " & .LineID
                ' Text values pass through the connector's Str2SQL before going into the
                ' statement, while numbers go in as bare literals.
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
                ' InvariantCulture keeps the decimal point a dot. A culture that writes 1234.5 as
                ' 1234,5 would turn one value into two inside the VALUES list, and every later
                ' column would be misaligned.
                sSQL += ", " & Convert.ToString(.NumField1, CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.NumField2, CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.NumField3, CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.NumField4, CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.NumField5, CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.NumField6, CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.NumField7, CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.DocumentLineID, CultureInfo.InvariantCulture)
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError carrying this method's
            ' name, so a caller that executes the result runs that instead of the INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets every column except ID to the object's current values and matches the row by ID. Each
    ''' stored column is therefore overwritten, not just the ones the caller changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceSublines
                sSQL = " UPDATE [FMS_InvoiceSublines] "
                sSQL += " SET "
                sSQL += " [InvoiceLineID] = " & .InvoiceLineID & ", "
                sSQL += " [LineID] = " & .LineID & ", "
                sSQL += " [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ", "
                sSQL += " [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ", "
                sSQL += " [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ", "
                sSQL += " [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4) & ", "
                sSQL += " [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5) & ", "
                sSQL += " [NumField1] = " & Convert.ToString(.NumField1, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField2] = " & Convert.ToString(.NumField2, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField3] = " & Convert.ToString(.NumField3, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField4] = " & Convert.ToString(.NumField4, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField5] = " & Convert.ToString(.NumField5, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField6] = " & Convert.ToString(.NumField6, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField7] = " & Convert.ToString(.NumField7, CultureInfo.InvariantCulture) & ", "
                ' The last SET item ends with a space rather than a comma, which keeps the WHERE
                ' that follows valid; a column added after it needs the comma moved.
                sSQL += " [DocumentLineID] = " & Convert.ToString(.DocumentLineID, CultureInfo.InvariantCulture) & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' With ID = 42, the statement ends in WHERE [ID] = 42.
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Variant of the update that writes only the two key columns and NumField1 to NumField7. The
    ''' five text columns and DocumentLineID keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceSublines_NonML(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceSublines
                sSQL = " UPDATE [FMS_InvoiceSublines] "
                sSQL += " SET "
                sSQL += " [InvoiceLineID] = " & .InvoiceLineID & ", "
                sSQL += " [LineID] = " & .LineID & ", "
                sSQL += " [NumField1] = " & Convert.ToString(.NumField1, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField2] = " & Convert.ToString(.NumField2, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField3] = " & Convert.ToString(.NumField3, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField4] = " & Convert.ToString(.NumField4, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField5] = " & Convert.ToString(.NumField5, CultureInfo.InvariantCulture) & ", "
                sSQL += " [NumField6] = " & Convert.ToString(.NumField6, CultureInfo.InvariantCulture) & ", "
                ' NumField7 closes the SET list in this variant, so it carries no trailing comma.
                sSQL += " [NumField7] = " & Convert.ToString(.NumField7, CultureInfo.InvariantCulture) & " "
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
    ''' Builds a DELETE for the single row whose ID matches the object; only the ID is read. It uses
    ''' the form without FROM, which SQL Server accepts.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' SQL Construction
            sSQL = " DELETE [FMS_InvoiceSublines] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typFMS_InvoiceSublines.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT for all sixteen columns that Populate_FMS_InvoiceSublines reads and
    ''' appends sCondition exactly as given. The condition must therefore bring its own leading
    ''' space and keyword, as in " WHERE [ID] = 7". With the default empty condition, the query
    ''' covers the whole table.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceSublines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [InvoiceLineID] "
            sSQL += ", [LineID] "
            sSQL += ", [TextField1] "
            sSQL += ", [TextField2] "
            sSQL += ", [TextField3] "
            sSQL += ", [TextField4] "
            sSQL += ", [TextField5] "
            sSQL += ", [NumField1] "
            sSQL += ", [NumField2] "
            sSQL += ", [NumField3] "
            sSQL += ", [NumField4] "
            sSQL += ", [NumField5] "
            sSQL += ", [NumField6] "
            sSQL += ", [NumField7] "
            sSQL += ", [DocumentLineID] " & vbNewLine
            sSQL += " FROM [FMS_InvoiceSublines] "
            ' No separator is added, so a condition without a leading space would run straight
            ' into the table name.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Returns a comma-separated column list, one column per line, for a caller to place into its
    ''' own statement. It starts with [LineID] and no leading comma, and it leaves out ID and
    ''' InvoiceLineID.
    ''' </summary>
    Public Shared Function GetSQL_TableFields(ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL += " [LineID] " & vbNewLine
            sSQL += ", [TextField1] " & vbNewLine
            sSQL += ", [TextField2] " & vbNewLine
            sSQL += ", [TextField3] " & vbNewLine
            sSQL += ", [TextField4] " & vbNewLine
            sSQL += ", [TextField5] " & vbNewLine
            sSQL += ", [NumField1] " & vbNewLine
            sSQL += ", [NumField2] " & vbNewLine
            sSQL += ", [NumField3] " & vbNewLine
            sSQL += ", [NumField4] " & vbNewLine
            sSQL += ", [NumField5] " & vbNewLine
            sSQL += ", [NumField6] " & vbNewLine
            sSQL += ", [NumField7] " & vbNewLine
            sSQL += ", [DocumentLineID] " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up one row by primary key: it turns the ID into a WHERE clause and delegates to the
    ''' String overload. Overload resolution on Long versus String decides which of the two runs;
    ''' for ID 42 the query ends in WHERE [ID] = 42.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceSublines(ByVal lFMS_InvoiceSublinesID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceSublines
        Dim tempFMS_InvoiceSublines As New cls_FMS_InvoiceSublines

        Try
            tempFMS_InvoiceSublines = GetFMS_InvoiceSublines(" WHERE [ID] = " & lFMS_InvoiceSublinesID, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return tempFMS_InvoiceSublines
    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and populates from row 0 only. If the clause matches
    ''' several rows, the rest are ignored; if it matches none, the returned object is unfilled.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceSublines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceSublines
        Dim tempFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_FMS_InvoiceSublines(typConnection, sSearchClause)

            ' The dataset from GetDataSet goes straight into Populate, which handles the empty and
            ' error cases itself.
            tempFMS_InvoiceSublines = Populate_FMS_InvoiceSublines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return tempFMS_InvoiceSublines
    End Function

    ''' <summary>
    ''' Collects every subline whose InvoiceLineID matches, in the order the dataset returns them.
    ''' The array starts empty rather than Nothing, so on no rows or an error the caller still gets
    ''' a zero-length array it can loop over.
    ''' </summary>
    Public Shared Function GetInvoiceSubLines(ByVal lInvoiceLineID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceSublines()
        Dim typArray() As cls_FMS_InvoiceSublines = {}
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet
        Dim udtError As DBConnector.TrueFalseErrorType

        Try
            sSQL = GetSQL_FMS_InvoiceSublines(typConnection, " WHERE [InvoiceLineID] = " & lInvoiceLineID)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            udtError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            'If sql call failed, report error
            Select Case udtError
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    'do nothing... just means that there were no rows returned in the dataset
                Case DBConnector.TrueFalseErrorType.False

                    For l As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' ReDim Preserve to the current Length raises the upper bound by one: a
                        ' 2-element array (bounds 0 to 1) becomes 3 elements (0 to 2), and the new
                        ' last slot is filled next. The array is copied on each row.
                        ReDim Preserve typArray(typArray.Length)
                        ' Populate catches its own errors, so a conversion failure on one row is
                        ' reported, that element stays partly filled, and the loop goes on to the
                        ' next row.
                        typArray(typArray.Length - 1) = Populate_FMS_InvoiceSublines(dtsDataset, typConnection, l)

                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typArray
    End Function
End Class
