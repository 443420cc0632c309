''' <summary>
''' Maps rows of the FMS_InvoiceDistribution table to cls_FMS_InvoiceDistribution objects and builds
''' the SQL that reads, inserts, updates and deletes them. Reads run the text from
''' GetSQL_FMS_InvoiceDistribution through the connector. Populate_FMS_InvoiceDistribution then
''' turns one dataset row at a time into an object. Writes build a statement with a GetSQL_
''' function, and either pass it to the connector's ExecSQL or return it as text for the caller to
''' run. Every method catches exceptions and passes them to typConnection.chlHandler.Err_Handler, so
''' callers get a default object, an empty array, False or a LogCriticalError call instead.
''' </summary>
Public Class clsInvoiceDistribution

    ''' <summary>
    ''' Builds one object from row lRow of the dataset's first table. With the default lRow of 0,
    ''' callers that expect a single match read only the first row.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceDistribution(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceDistribution

        ' The object is created before the Try, so an empty dataset, a connector error or a caught
        ' exception still returns an object with default values rather than Nothing.
        Populate_FMS_InvoiceDistribution = New cls_FMS_InvoiceDistribution

        Try

            With Populate_FMS_InvoiceDistribution
                ' DatasetIsEmpty is tri-state. The True (empty) result has no Case, so nothing is
                ' copied and the default object is returned.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case DBConnector.TrueFalseErrorType.False
                        Dim rowThis As DataRow

                        ' An lRow outside the table's row range raises here and lands in the Catch
                        ' below, leaving every field at its default.
                        rowThis = dtsDataset.Tables(0).Rows(lRow)
                        .ID = rowThis.Item("ID")
                        .InvoiceHeaderID = rowThis.Item("InvoiceHeaderID")
                        .GL_LocationID = rowThis.Item("GL_LocationID")
                        .GL_AccountID = rowThis.Item("GL_AccountID")
                        ' Description is the only column passed through ToString, which turns a
                        ' DBNull into an empty string.
                        .Description = rowThis.Item("Description").ToString
                        .Amount = rowThis.Item("Amount")
                        .ForeignAmount = rowThis.Item("ForeignAmount")
                        .CurrencyID = rowThis.Item("CurrencyID")

                        ' Writes the _CurrencyID member from the same column, but only when the
                        ' table has a CurrencyID column and its value is not DBNull.
                        If dtsDataset.Tables(0).Columns.Contains("CurrencyID") AndAlso Not IsDBNull(rowThis.Item("CurrencyID")) Then
                            Populate_FMS_InvoiceDistribution._CurrencyID = rowThis.Item("CurrencyID")
                        End If

                        rowThis = Nothing
                    ' The connector reported an error while checking the dataset, so its stored
                    ' exception is logged and the object keeps its default values.
                    Case DBConnector.TrueFalseErrorType.Error
                        'Logging Code
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

            End With


        Catch ex As Exception
            ' An exception partway through the assignments returns the object with the fields set
            ' so far and the rest at their defaults.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. Every failure path logs and leaves the
    ''' initial False.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As clsConnectionVars) As Boolean

        UpdateFMS_InvoiceDistribution = False

        Try
            Dim sSQL As String = ""

            ' If the builder hits an exception, it returns an EXEC LogCriticalError statement, and
            ' that statement is what gets executed here in place of the update.
            sSQL = GetSQL_Update_FMS_InvoiceDistribution(typFMS_InvoiceDistribution, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateFMS_InvoiceDistribution = True
            Else
                ' ExecSQL returned False, so the connector's last stored exception is what gets
                ' logged.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' No sInvHeaderAutoID is passed to the builder, so the inserted InvoiceHeaderID always comes
    ''' from the object itself.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As clsConnectionVars) As Boolean

        InsertFMS_InvoiceDistribution = False

        Try
            Dim sSQL As String = ""

            ' As with the update, a failed build yields the LogCriticalError text, which ExecSQL
            ' then runs.
            sSQL = GetSQL_Insert_FMS_InvoiceDistribution(typFMS_InvoiceDistribution, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertFMS_InvoiceDistribution = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Produces an INSERT for one distribution line. The statement is only returned, not executed,
    ''' so callers can batch it with other statements.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As clsConnectionVars, Optional ByVal sInvHeaderAutoID As String = "") As String

        GetSQL_Insert_FMS_InvoiceDistribution = ""

        Try

            With typFMS_InvoiceDistribution

                ' ID is not in the column list, so the statement supplies no value for it.
                GetSQL_Insert_FMS_InvoiceDistribution = " INSERT INTO [FMS_InvoiceDistribution] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & " ( "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & "  [InvoiceHeaderID] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", [GL_LocationID] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", [GL_AccountID] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", [Description] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", [Amount] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", [ForeignAmount] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", [CurrencyID] "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & " ) "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & " VALUES "
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & " ( "
                ' A non-empty sInvHeaderAutoID is inserted as raw SQL text in place of the
                ' object's InvoiceHeaderID. For example, passing "@HdrID" gives "VALUES (  @HdrID,
                ' 3, 17, ..." while the object's header ID is ignored.
                If sInvHeaderAutoID <> "" Then
                    GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & "  " & sInvHeaderAutoID
                Else
                    GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & "  " & .InvoiceHeaderID
                End If
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", " & .GL_LocationID
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", " & .GL_AccountID
                ' Description is the only value passed through Str2SQL. The numeric fields are
                ' appended as their plain string form without quotes.
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", " & .Amount
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", " & .ForeignAmount
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & ", " & .CurrencyID
                GetSQL_Insert_FMS_InvoiceDistribution = GetSQL_Insert_FMS_InvoiceDistribution & " ) "

            End With

        Catch ex As Exception

            ' On failure the result is an EXEC of LogCriticalError with this method's name. For
            ' example, it becomes "EXEC LogCriticalError 'GetSQL_Insert_FMS_InvoiceDistribution'",
            ' so a caller that runs the text calls that procedure instead of a half-built insert.
            GetSQL_Insert_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID for the row whose ID matches the
    ''' object.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_InvoiceDistribution = ""

        Try

            With typFMS_InvoiceDistribution

                GetSQL_Update_FMS_InvoiceDistribution = " UPDATE [FMS_InvoiceDistribution] "
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & " SET "
                ' Each SET value is taken from the object as is. A field left at its default
                ' overwrites the stored value with that default.
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & "  [InvoiceHeaderID] = " & .InvoiceHeaderID
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & ", [GL_LocationID] = " & .GL_LocationID
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & ", [GL_AccountID] = " & .GL_AccountID
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & ", [Amount] = " & .Amount
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & ", [ForeignAmount] = " & .ForeignAmount
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & ", [CurrencyID] = " & .CurrencyID
                ' The WHERE pieces concatenate to " WHERE  [ID]  = 42" for an object with ID 42,
                ' so exactly one row is targeted by key.
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & " WHERE "
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & " [ID] "
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & " = "
                GetSQL_Update_FMS_InvoiceDistribution = GetSQL_Update_FMS_InvoiceDistribution & .ID

            End With

        Catch ex As Exception

            ' The same LogCriticalError fallback as the insert builder, named after this method.
            GetSQL_Update_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_FMS_InvoiceDistribution, except Description is left out of the
    ''' SET list. The stored description therefore stays unchanged and Str2SQL is never called.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceDistribution_NonML(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_InvoiceDistribution_NonML = ""

        Try

            With typFMS_InvoiceDistribution
                GetSQL_Update_FMS_InvoiceDistribution_NonML = " UPDATE [FMS_InvoiceDistribution] "
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & " SET "
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & " [InvoiceHeaderID] = " & .InvoiceHeaderID
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & ", [GL_LocationID] = " & .GL_LocationID
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & ", [GL_AccountID] = " & .GL_AccountID
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & ", [Amount] = " & .Amount
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & ", [ForeignAmount] = " & .ForeignAmount
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & ", [CurrencyID] = " & .CurrencyID
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & " WHERE "
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & " [ID] "
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & " = "
                GetSQL_Update_FMS_InvoiceDistribution_NonML = GetSQL_Update_FMS_InvoiceDistribution_NonML & .ID

            End With

        Catch ex As Exception

            ' Falls back to the LogCriticalError call named after this method when building fails.
            GetSQL_Update_FMS_InvoiceDistribution_NonML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' Deletes the single row whose ID matches the object. Only the ID field of the object is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_FMS_InvoiceDistribution = ""

        Try

            ' T-SQL allows DELETE without FROM, so " DELETE [FMS_InvoiceDistribution]  WHERE  [ID]
            ' = 42" is a complete statement.
            GetSQL_Delete_FMS_InvoiceDistribution = " DELETE [FMS_InvoiceDistribution] "
            GetSQL_Delete_FMS_InvoiceDistribution = GetSQL_Delete_FMS_InvoiceDistribution & " WHERE "
            GetSQL_Delete_FMS_InvoiceDistribution = GetSQL_Delete_FMS_InvoiceDistribution & " [ID] = " & typFMS_InvoiceDistribution.ID

        Catch ex As Exception

            GetSQL_Delete_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' This overload removes every distribution line belonging to one invoice header rather than a
    ''' single row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceDistribution(ByVal lInvoiceHeaderID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_FMS_InvoiceDistribution = ""

        Try

            GetSQL_Delete_FMS_InvoiceDistribution = " DELETE [FMS_InvoiceDistribution] "
            GetSQL_Delete_FMS_InvoiceDistribution = GetSQL_Delete_FMS_InvoiceDistribution & " WHERE "
            ' The statement ends with a line break, so anything appended to the returned text
            ' starts on its own line.
            GetSQL_Delete_FMS_InvoiceDistribution = GetSQL_Delete_FMS_InvoiceDistribution & " [InvoiceHeaderID] = " & lInvoiceHeaderID & vbNewLine


        Catch ex As Exception

            GetSQL_Delete_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Returns the SELECT used by every read in this class. sCondition is appended verbatim after
    ''' the derived-table alias, so it must carry its own leading space and keyword, such as " WHERE
    ''' [ID] = 7". An empty sCondition selects all rows.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceDistribution(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_FMS_InvoiceDistribution = ""

        Try

            ' The inner query is wrapped as a derived table aliased FMS_InvoiceDistribution. An
            ' appended condition can then name [ID] or [InvoiceHeaderID] unqualified, because only
            ' the eight listed columns are visible outside it.
            GetSQL_FMS_InvoiceDistribution = " SELECT * FROM ("
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & " SELECT "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & "  [FMS_InvoiceDistribution].[ID] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ", [FMS_InvoiceDistribution].[InvoiceHeaderID] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ", [FMS_InvoiceDistribution].[GL_LocationID] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ", [FMS_InvoiceDistribution].[GL_AccountID] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ", [FMS_InvoiceDistribution].[Description] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ", [FMS_InvoiceDistribution].[Amount] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ", [FMS_InvoiceDistribution].[ForeignAmount] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ", [FMS_InvoiceDistribution].[CurrencyID] "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & " FROM [FMS_InvoiceDistribution] "
            GetSQL_FMS_InvoiceDistribution &= " LEFT JOIN FMS_GL_Account ON FMS_GL_Account.ID = [FMS_InvoiceDistribution].GL_AccountID "
            GetSQL_FMS_InvoiceDistribution &= " LEFT JOIN FMS_Account ON FMS_Account.ID = FMS_GL_Account.AccountID "
            ' The alias reuses the table's own name, so outer conditions written against
            ' FMS_InvoiceDistribution.[col] also resolve.
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & ") AS FMS_InvoiceDistribution "
            GetSQL_FMS_InvoiceDistribution = GetSQL_FMS_InvoiceDistribution & sCondition


        Catch ex As Exception

            GetSQL_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Looks up one row by key by delegating to the String overload. It returns a default object
    ''' when no row has that ID.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceDistribution(ByVal lFMS_InvoiceDistributionID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceDistribution

        GetFMS_InvoiceDistribution = New cls_FMS_InvoiceDistribution

        Try
            ' The argument is a String, so overload resolution picks the search-clause version of
            ' this function rather than recursing into this one.
            GetFMS_InvoiceDistribution = GetFMS_InvoiceDistribution(" WHERE [ID] = " & lFMS_InvoiceDistributionID, typConnection)
        Catch ex As Exception


            ' Only exceptions raised while building the clause reach here, because the String
            ' overload handles its own.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

#Region "Get Relations"

    ''' <summary>
    ''' Returns every distribution line for one invoice header as an array. It is an empty array,
    ''' not Nothing, when there are none or when an error occurs.
    ''' </summary>
    Public Shared Function GetInvoiceDistributions(ByVal lInvoiceHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceDistribution()
        ' Starting from an empty array gives the loop a length of 0 to grow from and gives callers
        ' an empty result on every failure path.
        GetInvoiceDistributions = {}
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_InvoiceDistribution(typConnection, " WHERE [InvoiceHeaderID] = " & lInvoiceHeaderID)

            ' The connector builds the dataset once, and every row is read from it in the loop
            ' below.
            Dim dtsDB As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result (True) has no Case, so the array stays empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDB)
                Case DBConnector.TrueFalseErrorType.False

                    For i As Integer = 0 To dtsDB.Tables(0).Rows.Count - 1

                        ' The array grows by one slot per row, and the next line fills the new
                        ' last slot. For three rows the length goes 0, 1, 2, 3, and row i ends up
                        ' at index i.
                        ReDim Preserve GetInvoiceDistributions(GetInvoiceDistributions.Length)
                        ' Each call re-checks the dataset for emptiness and copies only row i into
                        ' a new object.
                        GetInvoiceDistributions.SetValue(Populate_FMS_InvoiceDistribution(dtsDB, typConnection, i), GetInvoiceDistributions.Length - 1)

                    Next

                ' The connector failed to produce a usable dataset, so its stored exception is
                ' logged and the empty array is returned.
                Case DBConnector.TrueFalseErrorType.Error

                    'Logging code
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select


        Catch ex As Exception

            ' An exception mid-loop returns the array with the rows copied so far.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Get Funct"

    ''' <summary>
    ''' Runs the shared SELECT with a caller-supplied clause and returns only the first matching
    ''' row. The clause must begin with a space and WHERE, as in " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetFMS_InvoiceDistribution(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceDistribution

        GetFMS_InvoiceDistribution = New cls_FMS_InvoiceDistribution

        Dim sSQL As String = ""

        Try

            ' If building the SQL fails, sSQL holds the LogCriticalError call, and that call is
            ' what the connector runs next.
            sSQL = GetSQL_FMS_InvoiceDistribution(typConnection, sSearchClause)

            ' No row index is passed, so Populate reads row 0. Further rows that match the clause
            ' are ignored.
            GetFMS_InvoiceDistribution = Populate_FMS_InvoiceDistribution(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)


        Catch ex As Exception

            ' Only exceptions that escape Populate reach here, and the default object created
            ' above is then returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
