' Maps rows of the FMS_InvoiceRun table to and from cls_FMS_InvoiceRun objects by building SQL
' text and handing it to the connection's dbcConnector. Reads go from GetFMS_InvoiceRun through
' GetSQL_FMS_InvoiceRun and GetDataSet into Populate_FMS_InvoiceRun. Writes go from
' InsertFMS_InvoiceRun or UpdateFMS_InvoiceRun through a GetSQL_ builder into ExecSQL. Each method
' takes a clsConnectionVars that supplies the connector, the error handler and the parameter
' lookup. Exceptions are caught and passed to chlHandler.Err_Handler rather than rethrown, so
' callers get back an empty object, False, or fallback SQL text.
Imports System.Reflection
Imports DBConnector
Imports ICS_Security.clsICSSecurity

Public Class clsInvoiceRun
#Region "<Tables Definition> Table [FMS_InvoiceRun]"
    ''' <summary>
    ''' Maps row lRow (default 0, the first row) of the first table into a new object. The three
    ''' date columns are copied only when not DBNull, so a null date keeps the object's default. ID,
    ''' RunTypeID, Invoiced and UserID are copied directly, so a DBNull in one of them, or an lRow
    ''' past the last row, throws. That exception is caught and the object is returned filled only
    ''' up to the failing field.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceRun(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FMS_InvoiceRun
        Dim typFMS_InvoiceRun As New cls_FMS_InvoiceRun

        Try
            ' DatasetIsEmpty gives a three-way result. The True (empty) case falls to Case Else,
            ' so an empty result returns the new, unfilled object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False
                    Dim currentRow As DataRow
                    currentRow = dtsDataset.Tables(0).Rows(lRow)
                    With typFMS_InvoiceRun
                        .ID = currentRow.Item("ID")
                        ' ToString turns a DBNull RunNo into an empty string instead of throwing.
                        .RunNo = currentRow.Item("RunNo").ToString()
                        .RunTypeID = currentRow.Item("RunTypeID")

                        If Not (IsDBNull(currentRow.Item("RunDate"))) Then
                            .RunDate = currentRow.Item("RunDate")
                        End If
                        If Not (IsDBNull(currentRow.Item("FromDate"))) Then
                            .FromDate = currentRow.Item("FromDate")
                        End If
                        If Not (IsDBNull(currentRow.Item("UpToDate"))) Then
                            .UpToDate = currentRow.Item("UpToDate")
                        End If
                        .Invoiced = currentRow.Item("Invoiced")
                        .UserID = currentRow.Item("UserID")
                    End With
                    currentRow = Nothing
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typFMS_InvoiceRun
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. It does not check whether the generated text
    ''' is the UPDATE itself or the fallback from the builder.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceRun(typFMS_InvoiceRun As cls_FMS_InvoiceRun, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_InvoiceRun(typFMS_InvoiceRun, typConnection)
            If (typConnection.dbcConnector.ExecSQL(sSQL)) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' sSQLInvoiceNo is passed through unchanged as raw SQL for the RunNo value. See the builder.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceRun(typFMS_InvoiceRun As cls_FMS_InvoiceRun, typConnection As clsConnectionVars, Optional sSQLInvoiceNo As String = "") As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL &= GetSQL_Insert_FMS_InvoiceRun(typFMS_InvoiceRun, typConnection, sSQLInvoiceNo)
            If (typConnection.dbcConnector.ExecSQL(sSQL)) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order: RunNo, RunTypeID, RunDate,
    ''' FromDate, UpToDate, UserID, Invoiced. ID is not inserted. Strings and dates are formatted by
    ''' Str2SQL and Date2SQL, while RunTypeID, UserID and Invoiced are concatenated as their plain
    ''' string form without quotes.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceRun(typFMS_InvoiceRun As cls_FMS_InvoiceRun, typConnection As clsConnectionVars, Optional sSQLInvoiceAutoNo As String = "") As String
        Dim sReturn As String = ""
        Try
            With typFMS_InvoiceRun
                sReturn = " INSERT INTO [FMS_InvoiceRun] "
                sReturn &= " ( "
                sReturn &= "  [RunNo] "
                sReturn &= ", [RunTypeID] "
                sReturn &= ", [RunDate] "
                sReturn &= ", [FromDate] "
                sReturn &= ", [UpToDate] "
                sReturn &= ", [UserID] "
                sReturn &= ", [Invoiced] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                ' With no auto-number text, .RunNo is quoted through Str2SQL. Otherwise the given
                ' text is inserted unquoted, so it must be a complete SQL expression that yields
                ' the run number.
                If sSQLInvoiceAutoNo = "" Then
                    sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.RunNo)
                Else
                    sReturn &= " " & sSQLInvoiceAutoNo
                End If
                sReturn &= ", " & .RunTypeID
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.RunDate)
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.FromDate)
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.UpToDate)
                sReturn &= ", " & .UserID
                sReturn &= ", " & .Invoiced
                sReturn &= " ) "
            End With
        Catch ex As Exception
            ' On failure the half-built statement is replaced by a call to LogCriticalError with
            ' this method's name. Whoever executes the returned text then logs the failure instead
            ' of running broken SQL.
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Overwrites all seven non-key columns of the row whose ID matches .ID. The object should
    ''' therefore be fully loaded, for example through GetFMS_InvoiceRun, before it is changed and
    ''' saved; otherwise unset fields replace stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceRun(typFMS_InvoiceRun As cls_FMS_InvoiceRun, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typFMS_InvoiceRun
                sReturn = " UPDATE [FMS_InvoiceRun] "
                sReturn &= " SET "
                sReturn &= "  [RunNo] = " & typConnection.dbcConnector.Str2SQL(.RunNo)
                sReturn &= ", [RunTypeID] = " & .RunTypeID
                sReturn &= ", [RunDate] = " & typConnection.dbcConnector.Date2SQL(.RunDate)
                sReturn &= ", [FromDate] = " & typConnection.dbcConnector.Date2SQL(.FromDate)
                sReturn &= ", [UpToDate] = " & typConnection.dbcConnector.Date2SQL(.UpToDate)
                sReturn &= ", [UserID] = " & .UserID
                sReturn &= ", [Invoiced] = " & .Invoiced
                sReturn &= " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the matching ID; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceRun(typFMS_InvoiceRun As cls_FMS_InvoiceRun, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            sReturn = " DELETE [FMS_InvoiceRun] "
            sReturn &= " WHERE "
            sReturn &= " [ID] = " & typFMS_InvoiceRun.ID
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' sCondition is appended right after the table name, so it must carry its own leading space
    ''' and keyword, for example " WHERE [ID] = 5". Column order here differs from the INSERT, which
    ''' is harmless because Populate_FMS_InvoiceRun reads columns by name.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceRun(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [RunNo] "
            sSQL &= ", [RunTypeID] "
            sSQL &= ", [RunDate] "
            sSQL &= ", [UpToDate] "
            sSQL &= ", [FromDate] "
            sSQL &= ", [UserID] "
            sSQL &= ", [Invoiced] "
            sSQL &= " FROM [FMS_InvoiceRun] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a guarded update that sets Invoiced to 1 only while no FMS_PreInvoiceHeader row still
    ''' references the run. For an ID of 42 it yields IF NOT EXISTS(SELECT [ID] FROM
    ''' [FMS_PreInvoiceHeader] WHERE [InvoiceRunID] = 42) BEGIN UPDATE ... [Invoiced] = 1 WHERE [ID]
    ''' = 42 END. Unlike the other builders, an exception here returns the partial text rather than
    ''' a LogCriticalError call.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceRunInvoicedFlag(lInvoiceRunID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = ""
            ' The fragments that follow rely on their own leading spaces to stay separated, since
            ' only this line ends with a line break.
            sSQL &= " IF NOT EXISTS(SELECT [ID] FROM [FMS_PreInvoiceHeader] WHERE [InvoiceRunID] = " & lInvoiceRunID & ") " & vbNewLine
            sSQL &= " BEGIN "
            sSQL &= "   UPDATE FMS_InvoiceRun "
            sSQL &= "   SET "
            sSQL &= "       [Invoiced] = " & 1
            sSQL &= "   WHERE "
            sSQL &= "       [ID] = " & lInvoiceRunID
            sSQL &= " END "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns whatever CompleteTransaction reports. The guard may skip the update when pre-invoice
    ''' headers remain, so the flag can stay unset. Assigning to the function name sets the result,
    ''' which stays False on an exception.
    ''' </summary>
    Public Shared Function UpdateInvoiceRunInvoicedFlag(lInvoiceRunID As Long, typConnection As clsConnectionVars) As Boolean
        UpdateInvoiceRunInvoicedFlag = False

        Try
            Dim sSQL As String = GetSQL_UpdateInvoiceRunInvoicedFlag(lInvoiceRunID, typConnection)
            UpdateInvoiceRunInvoicedFlag = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a WHERE clause on ID and delegates to the string overload. A missing ID comes back as
    ''' a new, unfilled object rather than Nothing.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceRun(lFMS_InvoiceRunID As Long, typConnection As clsConnectionVars) As cls_FMS_InvoiceRun
        Dim typFMS_InvoiceRun As New DBStructure.cls_FMS_InvoiceRun
        Try
            typFMS_InvoiceRun = GetFMS_InvoiceRun(" WHERE [ID] = " & lFMS_InvoiceRunID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typFMS_InvoiceRun
    End Function

    ''' <summary>
    ''' Populate is called with its default row index, so only the first matching row is mapped and
    ''' any further rows are ignored.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceRun(sSearchClause As String, typConnection As clsConnectionVars) As cls_FMS_InvoiceRun
        Dim typFMS_InvoiceRun As New cls_FMS_InvoiceRun
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_InvoiceRun(typConnection, sSearchClause)
            typFMS_InvoiceRun = Populate_FMS_InvoiceRun(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typFMS_InvoiceRun
    End Function

    ''' <summary>
    ''' Reads the run's RunTypeID, then looks it up in the INVOICE_RUN_TYPE parameter class and
    ''' returns that entry's NumField1 as the enum value. If an exception occurs the result is never
    ''' assigned, so the enum's default value is returned.
    ''' </summary>
    Public Shared Function GetInvoiceRunType(lInvoiceRunID As Long, typConnection As clsConnectionVars) As eInvoiceRunType
        Dim sSQL As String = ""
        Dim lRunTypeID As Long

        Try
            sSQL = " SELECT RunTypeID FROM FMS_InvoiceRun WHERE ID = " & lInvoiceRunID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' No matching run leaves lRunTypeID at 0, and 0 is still passed to GetParamClass
                ' below.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    lRunTypeID = dtsDataset.Tables(0).Rows(0).Item("RunTypeID")
            End Select

            ' The enum comes from the parameter's NumField1, not from RunTypeID itself, so the two
            ' numbers need not be equal.
            GetInvoiceRunType = typConnection.prmParameters.GetParamClass("INVOICE_RUN_TYPE", lRunTypeID).NumField1

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
#End Region

End Class
