''' <summary>
''' Maps rows of the CustomerOrderImportExceptions table to and from
''' cls_CustomerOrderImportExceptions objects through Shared helpers that each take a
''' clsConnectionVars for database access and error reporting. The GetSQL_ functions only build SQL
''' text by string concatenation. Insert, Update and the Get functions hand that text to
''' dbcConnector to run, and Populate_CustomerOrderImportExceptions turns one DataSet row into an
''' object. SaveCustomerOrderImportExceptions and PopulateAllCustomerOrderImportExceptions move a
''' whole order's exception list between the order object and the table, while the IsExist functions
''' only test for uncleared rows. Every method catches its own exceptions and passes them, like
''' connector errors, to chlHandler.Err_Handler.
''' </summary>
Public Class clsCustomerOrderImportException

#Region "Populate_CustomerOrderImportExceptions"
    ''' <summary>
    ''' Builds one object from row lRow of the first table. lRow defaults to Nothing, which for a
    ''' Long is 0, so callers that pass no row index get the first row.
    ''' PopulateAllCustomerOrderImportExceptions passes 0, 1, 2 and so on to read every row.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderImportExceptions(ByVal dtsDataset As DataSet,
                                                                  ByVal typConnection As clsConnectionVars,
                                                                  Optional ByVal lRow As Long = Nothing) As cls_CustomerOrderImportExceptions
        ' Created up front so that an empty DataSet, a connector error or a caught exception all
        ' still return a new, unfilled object rather than Nothing.
        Dim typCustomerOrderImportExceptions As New cls_CustomerOrderImportExceptions
        Dim dtrMyDatarow As DataRow
        Try
            ' DatasetIsEmpty returns a three-way result. Only the False case reads a row; True
            ' leaves the object as created, and Error reports the connector's stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    'Do nothing.
                Case DBConnector.TrueFalseErrorType.False
                    dtrMyDatarow = dtsDataset.Tables(0).Rows(lRow)
                    With typCustomerOrderImportExceptions
                        ' ID, CustomerOrderID, the type ID and IsExceptionCleared are assigned
                        ' without a DBNull check, so a null in any of these columns throws and
                        ' lands in the Catch. The text columns go through ToString instead.
                        .ID = dtrMyDatarow.Item("ID")
                        .CustomerOrderID = dtrMyDatarow.Item("CustomerOrderID")
                        .RawDataLine = dtrMyDatarow.Item("RawDataLine").ToString
                        .ErrorMessage = dtrMyDatarow.Item("ErrorMessage").ToString
                        .FileName = dtrMyDatarow.Item("FileName").ToString
                        .CustomerOrderImportExceptionTypeID = dtrMyDatarow.Item("CustomerOrderImportExceptionTypeID")
                        ' A null LogWhen is skipped, so the property keeps whatever value a new
                        ' object holds.
                        If Not IsDBNull(dtrMyDatarow.Item("LogWhen")) Then .LogWhen = dtrMyDatarow.Item("LogWhen")
                        .IsExceptionCleared = dtrMyDatarow.Item("IsExceptionCleared")
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception 'Error Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderImportExceptions
    End Function
#End Region

#Region "Sub UpdateCustomerOrderImportExceptions"
    Public Shared Function UpdateCustomerOrderImportExceptions(ByVal typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions,
                                                               ByVal typConnection As clsConnectionVars) As Boolean
        ' Nothing for a Boolean is False, so the function returns False when an exception is
        ' caught before ExecSQL returns.
        Dim bolReturnValue As Boolean = Nothing
        Try
            Dim sSQL As String = ""
            ' Runs the UPDATE text, which targets the row whose ID matches the object's ID.
            sSQL = GetSQL_Update_CustomerOrderImportExceptions(typCustomerOrderImportExceptions, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            ' ExecSQL signals failure by returning False rather than throwing, so its stored error
            ' is fetched and reported here.
            If Not bolReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function
#End Region

#Region "Sub InsertCustomerOrderImportExceptions"
    Public Shared Function InsertCustomerOrderImportExceptions(ByVal typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions,
                                                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = Nothing
        Try
            Dim sSQL As String = ""
            ' If building the SQL fails, the text returned is an EXEC LogCriticalError call, and
            ' that call is what ExecSQL then runs.
            sSQL = GetSQL_Insert_CustomerOrderImportExceptions(typCustomerOrderImportExceptions, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bolReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function
#End Region

#Region "Function GetSQL_Insert_CustomerOrderImportExceptions"
    Public Shared Function GetSQL_Insert_CustomerOrderImportExceptions(ByVal typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, ByVal typConnection As clsConnectionVars) As String
        Dim sReturnValue As String = ""
        Try
            With typCustomerOrderImportExceptions
                ' ID is not in the column list, so the object's ID is not written by this
                ' statement.
                sReturnValue = " INSERT INTO [CustomerOrderImportExceptions] "
                sReturnValue = sReturnValue & " ( "
                sReturnValue = sReturnValue & "  [CustomerOrderID] "
                sReturnValue = sReturnValue & ", [RawDataLine] "
                sReturnValue = sReturnValue & ", [ErrorMessage] "
                sReturnValue = sReturnValue & ", [FileName] "
                sReturnValue = sReturnValue & ", [LogWhen] "
                sReturnValue = sReturnValue & ", [CustomerOrderImportExceptionTypeID] "
                sReturnValue = sReturnValue & ", [IsExceptionCleared] "
                sReturnValue = sReturnValue & " ) "
                sReturnValue = sReturnValue & " VALUES "
                sReturnValue = sReturnValue & " ( "
                ' Numeric fields are concatenated as they are, while text goes through Str2SQL and
                ' the date through Date2SQL. Any new column must follow the same pattern in the
                ' column list above and in the same position here.
                sReturnValue = sReturnValue & "  " & .CustomerOrderID
                sReturnValue = sReturnValue & ", " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
                sReturnValue = sReturnValue & ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                sReturnValue = sReturnValue & ", " & typConnection.dbcConnector.Str2SQL(.FileName)
                sReturnValue = sReturnValue & ", " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                sReturnValue = sReturnValue & ", " & .CustomerOrderImportExceptionTypeID
                sReturnValue = sReturnValue & ", " & .IsExceptionCleared
                sReturnValue = sReturnValue & " ) "
            End With
        Catch ex As Exception
            ' Replaces any partly built statement, so a caller that executes the result logs the
            ' failure instead of running broken SQL. For example, a failure here yields EXEC
            ' LogCriticalError 'GetSQL_Insert_CustomerOrderImportExceptions'.
            sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnValue
    End Function
#End Region

#Region "Function GetSQL_Update_CustomerOrderImportExceptions"
    Public Shared Function GetSQL_Update_CustomerOrderImportExceptions(ByVal typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, ByVal typConnection As clsConnectionVars) As String
        Dim sReturnValue As String = ""
        Try
            With typCustomerOrderImportExceptions
                sReturnValue = " UPDATE [CustomerOrderImportExceptions] "
                sReturnValue = sReturnValue & " SET "
                ' Every column except ID is overwritten from the object. Fields the caller never
                ' loaded are therefore written back with the object's current values.
                sReturnValue = sReturnValue & "  [CustomerOrderID] = " & .CustomerOrderID
                sReturnValue = sReturnValue & ", [RawDataLine] = " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
                sReturnValue = sReturnValue & ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                sReturnValue = sReturnValue & ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
                sReturnValue = sReturnValue & ", [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                sReturnValue = sReturnValue & ", [CustomerOrderImportExceptionTypeID] = " & .CustomerOrderImportExceptionTypeID
                sReturnValue = sReturnValue & ", [IsExceptionCleared] = " & .IsExceptionCleared
                sReturnValue = sReturnValue & " WHERE "
                sReturnValue = sReturnValue & " [ID] "
                sReturnValue = sReturnValue & " = "
                ' The WHERE clause limits the update to the single row whose ID equals the
                ' object's ID.
                sReturnValue = sReturnValue & .ID
            End With
        Catch ex As Exception
            sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnValue
    End Function
#End Region

#Region "Function GetSQL_Delete_CustomerOrderImportExceptions"
    Public Shared Function GetSQL_Delete_CustomerOrderImportExceptions(ByVal typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, ByVal typConnection As clsConnectionVars) As String
        Dim sReturnValue As String = ""
        Try
            sReturnValue = " DELETE [CustomerOrderImportExceptions] "
            sReturnValue = sReturnValue & " WHERE "
            ' Only the object's ID is used, so a row is deleted by key regardless of the other
            ' fields. The function only returns the text; it does not run it.
            sReturnValue = sReturnValue & " [ID] = " & typCustomerOrderImportExceptions.ID
        Catch ex As Exception
            sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnValue
    End Function
#End Region

#Region "Function GetSQL_CustomerOrderImportExceptions"
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must start with WHERE or ORDER
    ''' BY. The default empty string selects every row in the table.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderImportExceptions(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturnValue As String = ""
        Try
            sReturnValue = " SELECT "
            sReturnValue = sReturnValue & "  [ID] "
            sReturnValue = sReturnValue & ", [CustomerOrderID] "
            sReturnValue = sReturnValue & ", [RawDataLine] "
            sReturnValue = sReturnValue & ", [ErrorMessage] "
            sReturnValue = sReturnValue & ", [FileName] "
            sReturnValue = sReturnValue & ", [LogWhen] "
            sReturnValue = sReturnValue & ", [CustomerOrderImportExceptionTypeID] "
            sReturnValue = sReturnValue & ", [IsExceptionCleared] "
            sReturnValue = sReturnValue & " FROM [CustomerOrderImportExceptions] "
            ' The FROM text ends with a space, so a condition such as "WHERE [ID] = 5" joins
            ' correctly.
            sReturnValue = sReturnValue & sCondition
        Catch ex As Exception
            sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnValue
    End Function
#End Region

#Region "Function GetSQL_Update_CustomerOrderImportExceptions_ClearAllByCustomerOrderID"
    ''' <summary>
    ''' Builds a statement that marks every exception of one order as cleared. For lCustomerOrderID
    ''' = 42 it ends with SET [IsExceptionCleared] = 1 WHERE [CustomerOrderID] = 42. The caller must
    ''' execute the returned text.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderImportExceptions_ClearAllByCustomerOrderID(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sReturnValue As String = ""
        Try
            sReturnValue = " UPDATE [CustomerOrderImportExceptions] "
            sReturnValue = sReturnValue & " SET "
            sReturnValue = sReturnValue & " [IsExceptionCleared] = " & 1
            sReturnValue = sReturnValue & " WHERE "
            sReturnValue = sReturnValue & " [CustomerOrderID] "
            sReturnValue = sReturnValue & " = "
            sReturnValue = sReturnValue & lCustomerOrderID
        Catch ex As Exception
            sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnValue
    End Function
#End Region

#Region "Function GetCustomerOrderImportExceptions"
    ''' <summary>
    ''' The Long overload selects by primary key. It builds " WHERE [ID] = n" and delegates to the
    ''' String overload below.
    ''' </summary>
    Public Shared Function GetCustomerOrderImportExceptions(ByVal lCustomerOrderImportExceptionsID As Long, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderImportExceptions
        Dim typCustomerOrderImportExceptions As New cls_CustomerOrderImportExceptions
        Try
            typCustomerOrderImportExceptions = GetCustomerOrderImportExceptions(" WHERE [ID] = " & lCustomerOrderImportExceptionsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderImportExceptions
    End Function
#End Region

#Region "Function GetCustomerOrderImportExceptions"
    ''' <summary>
    ''' Only row 0 of the result is turned into an object, because Populate is called without a row
    ''' index. When several rows match, the rest are ignored, and when none match, an unfilled
    ''' object is returned.
    ''' </summary>
    Public Shared Function GetCustomerOrderImportExceptions(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderImportExceptions
        Dim typCustomerOrderImportExceptions As New cls_CustomerOrderImportExceptions
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CustomerOrderImportExceptions(typConnection, sSearchClause)
            typCustomerOrderImportExceptions = Populate_CustomerOrderImportExceptions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderImportExceptions
    End Function
#End Region

#Region "Save CustomerOrderImportExceptions"
    ''' <summary>
    ''' Stamps each exception in the order's list with the order's ID and then inserts it. The
    ''' order's ID must therefore already be set. Each call inserts every item again, so saving the
    ''' same order twice writes duplicate rows.
    ''' </summary>
    Public Shared Sub SaveCustomerOrderImportExceptions(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars)
        Try
            For Each typCustomerOrderImportException As cls_CustomerOrderImportExceptions In typCustomerOrder.CustomerOrderImportExceptions
                typCustomerOrderImportException.CustomerOrderID = typCustomerOrder.ID
                ' The Boolean result is not checked. A failed insert is reported inside
                ' InsertCustomerOrderImportExceptions, and the loop moves on to the next item.
                InsertCustomerOrderImportExceptions(typCustomerOrderImportException, typConnection)
            Next typCustomerOrderImportException
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Function IsExistExceptions"
    ''' <summary>
    ''' Returns True when at least one uncleared exception exists for the order. TOP 1 is used
    ''' because only the presence of a row matters, not the count.
    ''' </summary>
    Public Shared Function IsExistExceptions(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
            sSQL = sSQL & " WHERE CustomerOrderID = " & lCustomerOrderID
            ' DBConnector.YesNoType.No is concatenated as the value that marks an exception as not
            ' yet cleared.
            sSQL = sSQL & " AND IsExceptionCleared = " & DBConnector.YesNoType.No
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                ' The Error case reports the failure but returns nothing here, so control falls
                ' through to the final Return True.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This line is reached only after an error or a caught exception, so a failed check reads
        ' as exceptions existing.
        Return True
    End Function
#End Region

#Region "IsExistAddressExceptions"
    Public Shared Function IsExistAddressExceptions(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' Looks up the type ID from a parameter by code. The lookup's arguments, including the
            ' cast 6, are passed to clsParamVar as they are. Val turns text that does not start
            ' with a number into 0, which then filters on type ID 0.
            Dim AddressExceptionsType As Long = Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", ManageParameters.ReturnTypes.Code, "RECEIVER_ADDRESS_EXCEPTION", CType(6, ManageParameters.ReturnTypes), False, False))

            sSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
            sSQL = sSQL & " WHERE CustomerOrderID = " & lCustomerOrderID
            ' Same check as IsExistExceptions, narrowed to the one exception type read above.
            sSQL = sSQL & " AND CustomerOrderImportExceptionTypeID = " & AddressExceptionsType
            sSQL = sSQL & " AND IsExceptionCleared = " & DBConnector.YesNoType.No
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' As in IsExistExceptions, errors and exceptions fall through to True.
        Return True
    End Function

#End Region

#Region "Sub PopulateAllCustomerOrderImportExceptions"
    ''' <summary>
    ''' Appends every stored exception of the order to its CustomerOrderImportExceptions collection.
    ''' The collection is not cleared first, so calling this twice doubles the entries.
    ''' </summary>
    Public Shared Sub PopulateAllCustomerOrderImportExceptions(ByVal typConnection As clsConnectionVars, ByVal typCustomerOrder As cls_CustomerOrder)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CustomerOrderImportExceptions(typConnection, " WHERE CustomerOrderID = " & typCustomerOrder.ID)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Case Else covers both the empty and non-empty results. An empty table has a row
                ' count of 0, so the loop body never runs.
                Case Else
                    For i As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        ' Populate re-checks whether the DataSet is empty on every call, then
                        ' reads row i. Three rows, for example, give calls with 0, 1 and 2.
                        typCustomerOrder.CustomerOrderImportExceptions.Add(Populate_CustomerOrderImportExceptions(dtsData, typConnection, i))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
