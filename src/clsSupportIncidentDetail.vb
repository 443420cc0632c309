''' <summary>
''' Maps rows of the SupportIncidentDetail table to and from cls_SupportIncidentDetail objects by
''' building T-SQL text and handing it to the connector held in clsConnectionVars. Reads go from
''' GetSupportIncidentDetail (by ID or by a caller-written clause) to GetSQL_SupportIncidentDetail,
''' then the connector's GetDataSet, then Populate_SupportIncidentDetail, which copies one row of
''' the first table into a new object. Writes go from Insert/UpdateSupportIncidentDetail to the
''' matching GetSQL_ builder and then ExecTransaction. Those two methods either own the transaction
''' or leave it to the caller, depending on bWithinTxn. Every method catches exceptions and passes
''' them to chlHandler.Err_Handler, then returns its preset result: False, a LogCriticalError
''' string, or a default object.
''' </summary>
Public Class clsSupportIncidentDetail

    ''' <summary>
    ''' Copies row lRow (default 0) of the first DataTable into a new cls_SupportIncidentDetail.
    ''' When the dataset is empty or the connector reports an error, the object comes back with its
    ''' default property values, so the return alone does not distinguish "no row" from "failed".
    ''' </summary>
    Public Shared Function Populate_SupportIncidentDetail(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_SupportIncidentDetail

        Dim dtrDataRow As DataRow
        Dim typSupportIncidentDetail As New cls_SupportIncidentDetail

        Try
            ' DatasetIsEmpty gives a three-way answer. Only False reads data, True falls through
            ' to return the untouched new object, and Error reports the connector's stored
            ' exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False

                    ' An lRow at or beyond the row count raises here and lands in the Catch, e.g.
                    ' lRow = 2 on a one-row table; the default object is then returned.
                    dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
                    With typSupportIncidentDetail

                        ' Non-date columns are assigned without a DBNull check, so a NULL in, say,
                        ' SupplierID makes the assignment throw. The Catch reports it, and the
                        ' object is returned holding only the fields set before that column.
                        ' Columns read with ToString turn a NULL into an empty string instead.
                        .ID = dtrDataRow("ID")
                        .SupportNotesID = dtrDataRow("SupportNotesID")
                        .ProductID = dtrDataRow("ProductID")
                        .Comp_ProductID = dtrDataRow("Comp_ProductID")
                        .BatchSerialID = dtrDataRow("BatchSerialID")
                        .BatchSerial = dtrDataRow("BatchSerial").ToString
                        .Comp_BatchSerialID = dtrDataRow("Comp_BatchSerialID")
                        .Comp_BatchSerial = dtrDataRow("Comp_BatchSerial").ToString
                        ' The four dates and TimeReceived are copied only when non-NULL, so a NULL
                        ' column leaves the property at whatever value the new object starts with.
                        If Not IsDBNull(dtrDataRow("UseByDate")) Then .UseByDate = dtrDataRow("UseByDate")
                        If Not IsDBNull(dtrDataRow("Comp_UseByDate")) Then .Comp_UseByDate = dtrDataRow("Comp_UseByDate")
                        If Not IsDBNull(dtrDataRow("MFGDate")) Then .MFGDate = dtrDataRow("MFGDate")
                        If Not IsDBNull(dtrDataRow("Comp_MFGDate")) Then .Comp_MFGDate = dtrDataRow("Comp_MFGDate")
                        .Notes = dtrDataRow("Notes").ToString
                        .DetailHistory = dtrDataRow("DetailHistory").ToString
                        If Not IsDBNull(dtrDataRow("TimeReceived")) Then .TimeReceived = dtrDataRow("TimeReceived")
                        .IncidentNumber = dtrDataRow("IncidentNumber").ToString
                        .ProgressionStatusID = dtrDataRow("ProgressionStatusID")
                        .SupplierID = dtrDataRow("SupplierID")
                        ' The table column is ClassID but the property is IssueTypeID. The insert
                        ' and update builders write the same property back to ClassID, so both
                        ' names must be changed together.
                        .IssueTypeID = dtrDataRow("ClassID")
                        .IssueRelatedToEnum = dtrDataRow("IssueRelatedToEnum")
                        .ProductCode = dtrDataRow("ProductCode")
                        .ProductDesc = dtrDataRow("ProductDesc")
                        .Comp_ProductCode = dtrDataRow("Comp_ProductCode")
                        .Comp_ProductDesc = dtrDataRow("Comp_ProductDesc")

                    End With

            End Select
        Catch ex As Exception
            ' Covers both a bad row index and a failed conversion from an unguarded column.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSupportIncidentDetail

    End Function

    ''' <summary>
    ''' Writes the object's fields back using the statement from
    ''' GetSQL_Update_SupportIncidentDetail. With bWithinTxn False, the method opens its own
    ''' transaction and then commits or rolls it back. With True, it only executes, and leaves
    ''' commit, rollback and error reporting for a failed execution to the caller.
    ''' </summary>
    Public Shared Function UpdateSupportIncidentDetail(typSupportIncidentDetail As cls_SupportIncidentDetail, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

        ' Preset so that an early Exit Function or an exception returns False.
        UpdateSupportIncidentDetail = False

        Try

            'Check we are currently within a transaction
            Dim sSQL As String = ""

            If Not bWithinTxn Then
                ' If the transaction cannot start, nothing is executed and False is returned
                ' without any call to Err_Handler.
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    Exit Function
                End If
            End If


            'So we are in a transaction
            'Populate our SQL String
            sSQL = GetSQL_Update_SupportIncidentDetail(typSupportIncidentDetail, typConnection)
            ' The SQL may hold two UPDATE statements (see the builder). Both go through this
            ' single call, so with an owned transaction they commit or roll back together.
            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)


            ' Commit happens only after a successful execute. A failed execute or a failed commit
            ' both leave bSuccess False, which triggers the rollback and one Err_Handler call with
            ' the connector's last exception.
            If Not bWithinTxn Then
                'We are inside a transaction, but should commit this ourselves
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                If Not bSuccess Then
                    'Rollback the transaction
                    typConnection.dbcConnector.RollbackTransaction()

                    'Throw the error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            'Set the return variable
            UpdateSupportIncidentDetail = bSuccess

        Catch ex As Exception
            ' Reached for exceptions from the builder or connector calls; the return stays False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same transaction handling as UpdateSupportIncidentDetail, applied to the INSERT text. The ID
    ''' property of the object passed in is never set by this method.
    ''' </summary>
    Public Shared Function InsertSupportIncidentDetail(typSupportIncidentDetail As cls_SupportIncidentDetail, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

        InsertSupportIncidentDetail = False

        Try

            'Check we are currently within a transaction
            Dim sSQL As String = ""

            If Not bWithinTxn Then
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    Exit Function
                End If
            End If


            'So we are in a transaction
            'Populate our SQL String
            sSQL = GetSQL_Insert_SupportIncidentDetail(typSupportIncidentDetail, typConnection)
            ' With bWithinTxn True, a failure here is only returned as False; no rollback and no
            ' Err_Handler call happen in this method.
            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)


            If Not bWithinTxn Then
                'We are inside a transaction, but should commit this ourselves
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                If Not bSuccess Then
                    'Rollback the transaction
                    typConnection.dbcConnector.RollbackTransaction()

                    'Throw the error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            'Set the return variable
            InsertSupportIncidentDetail = bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds one INSERT statement from the object's fields. The column list and the VALUES list
    ''' are paired by position, so adding or moving a column means editing both lists at the same
    ''' place. ID is left out of both lists.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SupportIncidentDetail(typSupportIncidentDetail As cls_SupportIncidentDetail, typConnection As clsConnectionVars) As String

        GetSQL_Insert_SupportIncidentDetail = ""

        Try

            With typSupportIncidentDetail

                GetSQL_Insert_SupportIncidentDetail = " INSERT INTO [SupportIncidentDetail] "
                GetSQL_Insert_SupportIncidentDetail &= " ( "
                GetSQL_Insert_SupportIncidentDetail &= "  [SupportNotesID] "
                GetSQL_Insert_SupportIncidentDetail &= ", [ProductID] "
                GetSQL_Insert_SupportIncidentDetail &= ", [BatchSerialID]"
                GetSQL_Insert_SupportIncidentDetail &= ", [BatchSerial] "
                GetSQL_Insert_SupportIncidentDetail &= ", [UseByDate] "
                GetSQL_Insert_SupportIncidentDetail &= ", [MFGDate] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Notes] "
                GetSQL_Insert_SupportIncidentDetail &= ", [DetailHistory] "
                GetSQL_Insert_SupportIncidentDetail &= ", [TimeReceived] "
                GetSQL_Insert_SupportIncidentDetail &= ", [IncidentNumber] "
                GetSQL_Insert_SupportIncidentDetail &= ", [ProgressionStatusID] "
                GetSQL_Insert_SupportIncidentDetail &= ", [SupplierID] "
                GetSQL_Insert_SupportIncidentDetail &= ", [ClassID] "
                GetSQL_Insert_SupportIncidentDetail &= ", [IssueRelatedToEnum] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Comp_ProductID] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Comp_BatchSerialID] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Comp_BatchSerial] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Comp_UseByDate] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Comp_MFGDate] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Comp_ProductCode] "
                GetSQL_Insert_SupportIncidentDetail &= ", [Comp_ProductDesc] "
                GetSQL_Insert_SupportIncidentDetail &= ", [ProductCode] "
                GetSQL_Insert_SupportIncidentDetail &= ", [ProductDesc] "
                GetSQL_Insert_SupportIncidentDetail &= " ) "
                GetSQL_Insert_SupportIncidentDetail &= " VALUES "
                GetSQL_Insert_SupportIncidentDetail &= " ( "
                ' Numeric IDs and enum values are concatenated through VB's implicit string
                ' conversion, e.g. SupportNotesID 17 and ProductID 5 give "  17, 5". Strings go
                ' through Str2SQL and dates through Date2SQL, so the connector decides the literal
                ' form of those values.
                GetSQL_Insert_SupportIncidentDetail &= "  " & .SupportNotesID
                GetSQL_Insert_SupportIncidentDetail &= ", " & .ProductID
                GetSQL_Insert_SupportIncidentDetail &= ", " & .BatchSerialID
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.BatchSerial)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Date2SQL(.MFGDate)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.DetailHistory)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Date2SQL(.TimeReceived)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.IncidentNumber)
                GetSQL_Insert_SupportIncidentDetail &= ", " & .ProgressionStatusID
                GetSQL_Insert_SupportIncidentDetail &= ", " & .SupplierID
                ' IssueTypeID fills the ClassID column, the thirteenth entry in the column list
                ' above.
                GetSQL_Insert_SupportIncidentDetail &= ", " & .IssueTypeID
                GetSQL_Insert_SupportIncidentDetail &= ", " & .IssueRelatedToEnum
                GetSQL_Insert_SupportIncidentDetail &= ", " & .Comp_ProductID
                GetSQL_Insert_SupportIncidentDetail &= " , " & .Comp_BatchSerialID
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.Comp_BatchSerial)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Date2SQL(.Comp_UseByDate)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Date2SQL(.Comp_MFGDate)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.Comp_ProductCode)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.Comp_ProductDesc)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                GetSQL_Insert_SupportIncidentDetail &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                GetSQL_Insert_SupportIncidentDetail &= " ) "

            End With

        Catch ex As Exception

            ' On any exception the partial text is replaced by an EXEC LogCriticalError call
            ' naming this method. A caller that executes the result therefore runs that procedure
            ' instead of a half-built INSERT.
            GetSQL_Insert_SupportIncidentDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds UPDATE text keyed on SupportNotesID rather than ID, so every row sharing that
    ''' SupportNotesID receives the same values. The result can contain one or two statements in a
    ''' single string.
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportIncidentDetail(typSupportIncidentDetail As cls_SupportIncidentDetail, typConnection As clsConnectionVars) As String

        GetSQL_Update_SupportIncidentDetail = ""

        Try

            With typSupportIncidentDetail

                ' A non-blank DetailHistory adds a separate leading UPDATE of that column alone,
                ' for the same SupportNotesID. For example, "  " trims to "" and is skipped, while
                ' "Rev 2" with SupportNotesID 17 yields " UPDATE SupportIncidentDetail SET
                ' DetailHistory = ... WHERE [SupportNotesID] = 17", followed directly by the main
                ' UPDATE. A DetailHistory of Nothing makes Trim throw and sends control to the
                ' Catch.
                If .DetailHistory.Trim <> "" Then
                    GetSQL_Update_SupportIncidentDetail &= " UPDATE SupportIncidentDetail SET DetailHistory = " & typConnection.dbcConnector.Str2SQL(.DetailHistory) & " WHERE [SupportNotesID] = " & .SupportNotesID
                End If


                ' Appended with &= rather than assigned, so the optional DetailHistory statement
                ' above stays in front. The two statements are separated only by the leading
                ' space.
                GetSQL_Update_SupportIncidentDetail &= " UPDATE [SupportIncidentDetail] "
                GetSQL_Update_SupportIncidentDetail &= " SET "
                GetSQL_Update_SupportIncidentDetail &= "  [ProductID] = " & .ProductID
                GetSQL_Update_SupportIncidentDetail &= ", [BatchSerialID] = " & .BatchSerialID
                GetSQL_Update_SupportIncidentDetail &= ", [BatchSerial] = " & typConnection.dbcConnector.Str2SQL(.BatchSerial)
                GetSQL_Update_SupportIncidentDetail &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_SupportIncidentDetail &= ", [MFGDate] = " & typConnection.dbcConnector.Date2SQL(.MFGDate)
                GetSQL_Update_SupportIncidentDetail &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                'DetailHistory is not part of this update.  It is for the information of the modelling trends, when the incident existed but wasn't updated.
                GetSQL_Update_SupportIncidentDetail &= ", [TimeReceived] = " & typConnection.dbcConnector.Date2SQL(.TimeReceived)
                GetSQL_Update_SupportIncidentDetail &= ", [IncidentNumber] = " & typConnection.dbcConnector.Str2SQL(.IncidentNumber)
                GetSQL_Update_SupportIncidentDetail &= ", [ProgressionStatusID] = " & .ProgressionStatusID
                GetSQL_Update_SupportIncidentDetail &= ", [SupplierID] = " & .SupplierID
                GetSQL_Update_SupportIncidentDetail &= ", [ClassID] = " & .IssueTypeID
                GetSQL_Update_SupportIncidentDetail &= ", [IssueRelatedToEnum] = " & .IssueRelatedToEnum
                GetSQL_Update_SupportIncidentDetail &= ", [Comp_ProductID] = " & .Comp_ProductID
                GetSQL_Update_SupportIncidentDetail &= ", [Comp_BatchSerialID] = " & .Comp_BatchSerialID
                GetSQL_Update_SupportIncidentDetail &= ", [Comp_BatchSerial] = " & typConnection.dbcConnector.Str2SQL(.Comp_BatchSerial)
                GetSQL_Update_SupportIncidentDetail &= ", [Comp_UseByDate] = " & typConnection.dbcConnector.Date2SQL(.Comp_UseByDate)
                GetSQL_Update_SupportIncidentDetail &= ", [Comp_MFGDate] = " & typConnection.dbcConnector.Date2SQL(.Comp_MFGDate)
                GetSQL_Update_SupportIncidentDetail &= ", [Comp_ProductCode] = " & typConnection.dbcConnector.Str2SQL(.Comp_ProductCode)
                GetSQL_Update_SupportIncidentDetail &= ", [Comp_ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.Comp_ProductDesc)
                GetSQL_Update_SupportIncidentDetail &= ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                GetSQL_Update_SupportIncidentDetail &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                GetSQL_Update_SupportIncidentDetail &= " WHERE "
                ' Without this clause the statement would change every row, so SupportNotesID must
                ' be set on the object before calling.
                GetSQL_Update_SupportIncidentDetail &= "  [SupportNotesID] = " & .SupportNotesID

            End With

        Catch ex As Exception

            ' Replaces both statements with the LogCriticalError call, as in the insert builder.
            GetSQL_Update_SupportIncidentDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns DELETE text only; nothing in this class executes it. Unlike the update, it is keyed
    ''' on ID, so the object's ID must be the one read back by Populate_SupportIncidentDetail.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SupportIncidentDetail(typSupportIncidentDetail As cls_SupportIncidentDetail, typConnection As clsConnectionVars) As String

        GetSQL_Delete_SupportIncidentDetail = ""

        Try

            GetSQL_Delete_SupportIncidentDetail = " DELETE [SupportIncidentDetail] "
            GetSQL_Delete_SupportIncidentDetail &= " WHERE "
            ' An ID of 0 still yields well-formed text, " DELETE [SupportIncidentDetail]  WHERE
            ' [ID] = 0".
            GetSQL_Delete_SupportIncidentDetail &= " [ID] = " & typSupportIncidentDetail.ID

        Catch ex As Exception

            ' On failure the caller receives the LogCriticalError call instead of a DELETE.
            GetSQL_Delete_SupportIncidentDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds the SELECT used by the read path. The selected column names are the ones
    ''' Populate_SupportIncidentDetail indexes, so a column dropped here makes Populate throw when
    ''' it reads that field.
    ''' </summary>
    Public Shared Function GetSQL_SupportIncidentDetail(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        GetSQL_SupportIncidentDetail = ""

        Try

            GetSQL_SupportIncidentDetail = " SELECT "
            GetSQL_SupportIncidentDetail &= "  [ID] "
            GetSQL_SupportIncidentDetail &= ", [SupportNotesID] "
            GetSQL_SupportIncidentDetail &= ", [ProductID] "
            GetSQL_SupportIncidentDetail &= ", [BatchSerialID] "
            GetSQL_SupportIncidentDetail &= ", [BatchSerial] "
            GetSQL_SupportIncidentDetail &= ", [UseByDate] "
            GetSQL_SupportIncidentDetail &= ", [MFGDate] "
            GetSQL_SupportIncidentDetail &= ", [Notes] "
            GetSQL_SupportIncidentDetail &= ", [DetailHistory] "
            GetSQL_SupportIncidentDetail &= ", [TimeReceived] "
            GetSQL_SupportIncidentDetail &= ", [IncidentNumber] "
            GetSQL_SupportIncidentDetail &= ", [ProgressionStatusID] "
            GetSQL_SupportIncidentDetail &= ", [SupplierID] "
            GetSQL_SupportIncidentDetail &= ", [ClassID] "
            GetSQL_SupportIncidentDetail &= ", [IssueRelatedToEnum] "
            GetSQL_SupportIncidentDetail &= ", [Comp_ProductID] "
            GetSQL_SupportIncidentDetail &= ", [Comp_BatchSerialID]"
            GetSQL_SupportIncidentDetail &= ", [Comp_BatchSerial] "
            GetSQL_SupportIncidentDetail &= ", [Comp_UseByDate] "
            GetSQL_SupportIncidentDetail &= ", [Comp_MFGDate] "
            GetSQL_SupportIncidentDetail &= ", [Comp_ProductCode] "
            GetSQL_SupportIncidentDetail &= ", [Comp_ProductDesc] "
            GetSQL_SupportIncidentDetail &= ", [ProductCode] "
            GetSQL_SupportIncidentDetail &= ", [ProductDesc] "
            GetSQL_SupportIncidentDetail &= " FROM [SupportIncidentDetail] "
            ' sCondition is appended verbatim right after the table name, so it must start with a
            ' space and a keyword, e.g. " WHERE [SupportNotesID] = 17". The default empty string
            ' selects every row.
            GetSQL_SupportIncidentDetail &= sCondition

        Catch ex As Exception

            ' On failure the caller receives the LogCriticalError call instead of a SELECT.
            GetSQL_SupportIncidentDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Reads the row with the given ID by building a WHERE clause and passing it to the String
    ''' overload. The default object set here is what comes back if that call throws.
    ''' </summary>
    Public Shared Function GetSupportIncidentDetail(lSupportIncidentDetailID As Long, typConnection As clsConnectionVars) As cls_SupportIncidentDetail

        GetSupportIncidentDetail = New cls_SupportIncidentDetail

        Try

            ' For ID 42 the clause is " WHERE [ID] = 42". Because it is now a String, overload
            ' resolution picks the other GetSupportIncidentDetail rather than recursing into this
            ' one.
            GetSupportIncidentDetail = GetSupportIncidentDetail(" WHERE [ID] = " & lSupportIncidentDetailID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Runs the SELECT with any caller-built clause and returns only the first matching row, since
    ''' Populate is called with its default lRow 0. Further matches are ignored, and no match
    ''' returns a default object.
    ''' </summary>
    Public Shared Function GetSupportIncidentDetail(sSearchClause As String, typConnection As clsConnectionVars) As cls_SupportIncidentDetail

        GetSupportIncidentDetail = New cls_SupportIncidentDetail

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_SupportIncidentDetail(typConnection, sSearchClause)
            ' GetDataSet's result goes straight into Populate, whose DatasetIsEmpty check is what
            ' handles an empty or failed query.
            GetSupportIncidentDetail = Populate_SupportIncidentDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
