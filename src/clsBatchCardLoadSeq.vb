''' <summary>
''' Maps rows of the FML_BatchCardLoadSeq table to cls_FML_BatchCardLoadSeq objects and back,
''' building SELECT, INSERT, UPDATE and DELETE text by string concatenation and running it through
''' typConnection.dbcConnector. Reads go from GetFML_BatchCardLoadSeq to
''' GetSQL_FML_BatchCardLoadSeq, then GetDataSet, then the DataSet overload of Populate, which
''' checks for an empty result and passes the first table's DefaultView to the DataView overload.
''' Writes go through InsertFML or UpdateFML, each calling its GetSQL builder and then ExecSQL. The
''' two Save methods spread a quantity change across the load rows of one BatchCardPartsUsed record
''' in a fixed order. For each row they touch, they recompute Quantity as SeqPickedQty minus
''' SeqUsedQty, reset ThisLoadComplete and write the row back at once. Errors go to
''' typConnection.chlHandler.Err_Handler instead of being thrown, so callers get a default object, a
''' LogCriticalError statement or False.
''' </summary>
Public Class clsBatchCardLoadSeq


    ''' <summary>
    ''' Copies row lRow of the view into a new object; if the index is out of range or a column
    ''' fails to convert, the exception is reported and the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardLoadSeq(ByVal dtvDataView As DataView, ByVal typConnection As clsConnectionVars, _
   Optional ByVal lRow As Long = 0) As cls_FML_BatchCardLoadSeq

        Dim typFML_BatchCardLoadSeq As New cls_FML_BatchCardLoadSeq

        Try

            With dtvDataView.Item(lRow)

                ' Val of ToString turns a DBNull ID column into 0 instead of throwing, whereas
                ' columns assigned directly, such as SeqPickedQty below, are expected to be
                ' non-null.
                typFML_BatchCardLoadSeq.ID = Val(.Item("ID").ToString)
                typFML_BatchCardLoadSeq.SplitOriginalID = Val(.Item("SplitOriginalID").ToString)
                typFML_BatchCardLoadSeq.SeqPickedQty = .Item("SeqPickedQty")
                typFML_BatchCardLoadSeq.SeqUsedQty = .Item("SeqUsedQty")
                ' CType onto YesNoType needs the stored flag to convert to that enum, and
                ' GetSQL_Insert/Update write it back as the enum's number via CStr.
                typFML_BatchCardLoadSeq.DoNotLoad = CType(.Item("DoNotLoad"), DBConnector.YesNoType)
                typFML_BatchCardLoadSeq.ReadyToLoad = CType(.Item("ReadyToLoad"), DBConnector.YesNoType)
                typFML_BatchCardLoadSeq.BatchCardPartsUsedID = .Item("BatchCardPartsUsedID")
                typFML_BatchCardLoadSeq.Sequence = .Item("Sequence")
                typFML_BatchCardLoadSeq.Quantity = .Item("Quantity")
                ' Nullable date columns are only assigned when present, so a null leaves the
                ' property at the new object's initial value.
                If Not IsDBNull(.Item("StartTime")) Then typFML_BatchCardLoadSeq.StartTime = .Item("StartTime")
                If Not IsDBNull(.Item("EndTime")) Then typFML_BatchCardLoadSeq.EndTime = .Item("EndTime")
                typFML_BatchCardLoadSeq.BatchHasBeenSplit = CType(.Item("BatchHasBeenSplit"), DBConnector.YesNoType)
                typFML_BatchCardLoadSeq.ThisLoadComplete = CType(.Item("ThisLoadComplete"), DBConnector.YesNoType)
                typFML_BatchCardLoadSeq.LoadFullyUsed = CType(.Item("LoadFullyUsed"), DBConnector.YesNoType)
                typFML_BatchCardLoadSeq.UsedForOutputQty = .Item("UsedForOutputQty")
                typFML_BatchCardLoadSeq.OutputQty = .Item("OutputQty")
                typFML_BatchCardLoadSeq.OutputUOMID = .Item("OutputUOMID")
                If Not IsDBNull(.Item("EnteredDate")) Then typFML_BatchCardLoadSeq.EnteredDate = .Item("EnteredDate")
                typFML_BatchCardLoadSeq.EnteredByID = Val(.Item("EnteredByID").ToString)
                If Not IsDBNull(.Item("LastUpdated")) Then typFML_BatchCardLoadSeq.LastUpdated = .Item("LastUpdated")
                typFML_BatchCardLoadSeq.LastUserID = Val(.Item("LastUserID").ToString)
                ' OrigSeqUsedQty is not in the column list of GetSQL_FML_BatchCardLoadSeq, so it
                ' is only read when a caller's own query supplies it; the Contains check avoids an
                ' exception on views that lack it, and the value goes straight into the
                ' _OrigSeqUsedQty field.
                If dtvDataView.Table.Columns.Contains("OrigSeqUsedQty") Then
                    If Not IsDBNull(.Item("OrigSeqUsedQty")) Then typFML_BatchCardLoadSeq._OrigSeqUsedQty = .Item("OrigSeqUsedQty")

                End If

            End With

        Catch Excep As Exception
            ' Reported without rethrowing, so the caller receives whatever fields were set before
            ' the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardLoadSeq

    End Function

    ''' <summary>
    ''' Entry point for raw query results; lRow lets SavePartsUsedIntoSequence and
    ''' SavePickedQtyAlterIntoSequence walk a multi-row result one row at a time.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardLoadSeq(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
    Optional ByVal lRow As Long = 0) As cls_FML_BatchCardLoadSeq

        Dim typFML_BatchCardLoadSeq As New cls_FML_BatchCardLoadSeq

        Try

            ' DatasetIsEmpty gives three outcomes: Error reports the connector's stored exception,
            ' False populates from the first table, and True (no rows) falls through so a fresh
            ' default object is returned rather than Nothing.
            Select Case CType(typConnection.dbcConnector.DatasetIsEmpty(dtsDataset), DBConnector.TrueFalseErrorType)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    typFML_BatchCardLoadSeq = Populate_FML_BatchCardLoadSeq(dtsDataset.Tables(0).DefaultView, typConnection, lRow)

            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardLoadSeq

    End Function

    ' Update Data
    Public Shared Function UpdateFML_BatchCardLoadSeq(ByVal typFML_BatchCardLoadSeq As cls_FML_BatchCardLoadSeq, ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False unless ExecSQL reports success, so any exception also yields False.
        Dim bReturn As Boolean = False

        Try

            Dim sSQLStatement As String = ""

            ' EXECUTE SQL Statement

            sSQLStatement = GetSQL_Update_FML_BatchCardLoadSeq(typFML_BatchCardLoadSeq, typConnection)

            ' If the builder failed, the statement is the EXEC LogCriticalError text, so ExecSQL
            ' runs that logging call instead of an update.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQLStatement)

            If Not bReturn Then
                ' ExecSQL only returns a flag, so the failure detail is fetched from the
                ' connector's last stored exception.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ' Insert Data
    Public Shared Function InsertFML_BatchCardLoadSeq(ByVal typFML_BatchCardLoadSeq As cls_FML_BatchCardLoadSeq, ByVal typConnection As clsConnectionVars) As Boolean

        ' Same pattern as UpdateFML_BatchCardLoadSeq, but with the INSERT text; the new row's ID
        ' is not read back here.
        Dim bReturn As Boolean = False

        Try

            Dim sSQLStatement As String = ""

            ' EXECUTE SQL Statement

            sSQLStatement = GetSQL_Insert_FML_BatchCardLoadSeq(typFML_BatchCardLoadSeq, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQLStatement)

            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ' SQL INSERT Statement
    Public Shared Function GetSQL_Insert_FML_BatchCardLoadSeq(ByVal typFML_BatchCardLoadSeq As cls_FML_BatchCardLoadSeq, ByVal typConnection As clsConnectionVars) As String

        ' The column list and the VALUES list must stay in the same order, since each value is
        ' matched to its column by position alone.
        Dim sSQLStatement As String = ""

        Try

            With typFML_BatchCardLoadSeq

                sSQLStatement = " INSERT INTO [FML_BatchCardLoadSeq] "
                sSQLStatement &= " ( "
                ' ID is not in the column list, so it is never written by this statement.
                sSQLStatement &= "  [BatchCardPartsUsedID] "
                sSQLStatement &= ", [SplitOriginalID] "
                sSQLStatement &= ", [SeqPickedQty] "
                sSQLStatement &= ", [SeqUsedQty] "
                sSQLStatement &= ", [DoNotLoad] "
                sSQLStatement &= ", [ReadyToLoad] "
                sSQLStatement &= ", [Sequence] "
                sSQLStatement &= ", [Quantity] "
                sSQLStatement &= ", [StartTime] "
                sSQLStatement &= ", [EndTime] "
                sSQLStatement &= ", [BatchHasBeenSplit] "
                sSQLStatement &= ", [ThisLoadComplete] "
                sSQLStatement &= ", [LoadFullyUsed] "
                sSQLStatement &= ", [UsedForOutputQty] "
                sSQLStatement &= ", [OutputQty] "
                sSQLStatement &= ", [OutputUOMID] "
                sSQLStatement &= ", [EnteredDate] "
                sSQLStatement &= ", [EnteredByID] "
                sSQLStatement &= ", [LastUpdated] "
                sSQLStatement &= ", [LastUserID] "

                sSQLStatement &= " ) "
                sSQLStatement &= " VALUES "
                sSQLStatement &= " ( "
                ' Numbers are appended in their default string form with no quoting, so decimal
                ' quantities depend on the current culture producing a form SQL accepts.
                sSQLStatement &= "  " & .BatchCardPartsUsedID
                sSQLStatement &= ", " & .SplitOriginalID
                sSQLStatement &= ", " & .SeqPickedQty
                sSQLStatement &= ", " & .SeqUsedQty
                sSQLStatement &= ", " & CStr(.DoNotLoad)
                sSQLStatement &= ", " & CStr(.ReadyToLoad)
                sSQLStatement &= ", " & .Sequence
                sSQLStatement &= ", " & .Quantity
                ' Date text and any handling of unset dates come from Date2SQL in the connector.
                sSQLStatement &= ", " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQLStatement &= ", " & typConnection.dbcConnector.Date2SQL(.EndTime)
                sSQLStatement &= ", " & CStr(.BatchHasBeenSplit)
                sSQLStatement &= ", " & CStr(.ThisLoadComplete)
                sSQLStatement &= ", " & CStr(.LoadFullyUsed)
                sSQLStatement &= ", " & .UsedForOutputQty
                sSQLStatement &= ", " & .OutputQty
                sSQLStatement &= ", " & .OutputUOMID
                sSQLStatement &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQLStatement &= ", " & .EnteredByID
                ' LastUpdated is taken from the server clock, so the object's LastUpdated value is
                ' ignored on insert.
                sSQLStatement &= ", getdate() "
                sSQLStatement &= ", " & .LastUserID
                sSQLStatement &= " ) "

            End With

        Catch Excep As Exception
            ' On failure the partial INSERT is swapped for a call that logs this method's name, so
            ' running the returned text never writes half a row.
            sSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQLStatement

    End Function

    ' SQL UPDATE Statement
    Public Shared Function GetSQL_Update_FML_BatchCardLoadSeq(ByVal typFML_BatchCardLoadSeq As cls_FML_BatchCardLoadSeq, ByVal typConnection As clsConnectionVars) As String

        ' Every stored column except ID is overwritten from the object, so it should come from a
        ' full Populate first, or EnteredDate, EnteredByID and the flags are replaced by defaults.
        Dim sSQLStatement As String = ""

        Try

            With typFML_BatchCardLoadSeq

                sSQLStatement = " UPDATE [FML_BatchCardLoadSeq] "
                sSQLStatement &= " SET "
                sSQLStatement &= "  [BatchCardPartsUsedID] = " & .BatchCardPartsUsedID
                sSQLStatement &= ", [Sequence] = " & .Sequence
                sSQLStatement &= ", [Quantity] = " & .Quantity
                sSQLStatement &= ", [SplitOriginalID] = " & .SplitOriginalID
                sSQLStatement &= ", [SeqPickedQty] = " & .SeqPickedQty
                sSQLStatement &= ", [SeqUsedQty] = " & .SeqUsedQty
                sSQLStatement &= ", [DoNotLoad] = " & CStr(.DoNotLoad)
                sSQLStatement &= ", [ReadyToLoad] = " & CStr(.ReadyToLoad)
                sSQLStatement &= ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQLStatement &= ", [EndTime] = " & typConnection.dbcConnector.Date2SQL(.EndTime)
                sSQLStatement &= ", [BatchHasBeenSplit] = " & CStr(.BatchHasBeenSplit)
                sSQLStatement &= ", [ThisLoadComplete] = " & CStr(.ThisLoadComplete)
                sSQLStatement &= ", [LoadFullyUsed] = " & CStr(.LoadFullyUsed)
                sSQLStatement &= ", [UsedForOutputQty] = " & .UsedForOutputQty
                sSQLStatement &= ", [OutputQty] = " & .OutputQty
                sSQLStatement &= ", [OutputUOMID] = " & .OutputUOMID
                sSQLStatement &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQLStatement &= ", [EnteredByID] = " & .EnteredByID
                ' As on insert, LastUpdated is set from the server clock rather than from the
                ' object.
                sSQLStatement &= ", [LastUpdated] = getdate() "
                sSQLStatement &= ", [LastUserID] = " & .LastUserID
                sSQLStatement &= " WHERE "
                sSQLStatement &= " [ID] "
                sSQLStatement &= " = "
                ' The key comes from .ID with no check, so the statement only affects a row whose
                ' ID equals that value.
                sSQLStatement &= .ID

            End With

        Catch Excep As Exception
            sSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQLStatement

    End Function

    ' SQL DELETE Statement
    Public Shared Function GetSQL_Delete_FML_BatchCardLoadSeq(ByVal typFML_BatchCardLoadSeq As cls_FML_BatchCardLoadSeq, ByVal typConnection As clsConnectionVars) As String

        ' Only builds the statement; nothing in this class executes it.
        Dim sSQLStatement As String = ""

        Try

            sSQLStatement = " DELETE [FML_BatchCardLoadSeq] "
            sSQLStatement &= " WHERE "

            sSQLStatement &= " [ID] = " & typFML_BatchCardLoadSeq.ID

        Catch Excep As Exception
            sSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQLStatement

    End Function

    ' SQL SELECT Statement
    Public Shared Function GetSQL_FML_BatchCardLoadSeq(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        ' sCondition is appended right after the FROM clause, so it must begin with a space and
        ' may hold WHERE and ORDER BY; an empty string selects the whole table.
        Dim sSQLStatement As String = ""

        Try

            sSQLStatement = " SELECT "
            ' The columns read by Populate_FML_BatchCardLoadSeq must appear here, apart from
            ' OrigSeqUsedQty, which Populate only reads when a caller's query supplies it.
            sSQLStatement &= "  [ID] "
            sSQLStatement &= ", [BatchCardPartsUsedID] "
            sSQLStatement &= ", [SplitOriginalID] "
            sSQLStatement &= ", [SeqPickedQty] "
            sSQLStatement &= ", [SeqUsedQty] "
            sSQLStatement &= ", [DoNotLoad] "
            sSQLStatement &= ", [ReadyToLoad] "
            sSQLStatement &= ", [Sequence] "
            sSQLStatement &= ", [Quantity] "
            sSQLStatement &= ", [StartTime] "
            sSQLStatement &= ", [EndTime] "
            sSQLStatement &= ", [BatchHasBeenSplit] "
            sSQLStatement &= ", [ThisLoadComplete] "
            sSQLStatement &= ", [LoadFullyUsed] "
            sSQLStatement &= ", [UsedForOutputQty] "
            sSQLStatement &= ", [OutputQty] "
            sSQLStatement &= ", [OutputUOMID] "
            sSQLStatement &= ", [EnteredDate] "
            sSQLStatement &= ", [EnteredByID] "
            sSQLStatement &= ", [LastUpdated] "
            sSQLStatement &= ", [LastUserID] "
            sSQLStatement &= " FROM [FML_BatchCardLoadSeq] "
            sSQLStatement &= sCondition

        Catch Excep As Exception
            sSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQLStatement

    End Function

    ' Read a particular record
    Public Shared Function GetFML_BatchCardLoadSeq(ByVal lFML_BatchCardLoadSeqID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardLoadSeq

        Dim typFML_BatchCardLoadSeq As New cls_FML_BatchCardLoadSeq

        Try

            ' The ID is appended as a number into a WHERE clause, and the clause overload does the
            ' query and mapping.
            typFML_BatchCardLoadSeq = GetFML_BatchCardLoadSeq(" WHERE [ID] = " & lFML_BatchCardLoadSeqID, typConnection)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardLoadSeq

    End Function

    ' Read a particular record by passing in a particular SQL CONDITION clause
    Public Shared Function GetFML_BatchCardLoadSeq(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardLoadSeq

        Dim typFML_BatchCardLoadSeq As New cls_FML_BatchCardLoadSeq

        Try

            Dim sSQLStatement As String = ""
            sSQLStatement = GetSQL_FML_BatchCardLoadSeq(typConnection, sSearchClause)

            ' Populate is called without lRow, so only the first matching row is mapped and any
            ' further matches are ignored.
            typFML_BatchCardLoadSeq = Populate_FML_BatchCardLoadSeq(typConnection.dbcConnector.GetDataSet(sSQLStatement), typConnection)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardLoadSeq

    End Function

    ''' <summary>
    ''' Spreads typBatchCardPartsUsed.UsedQty over that part's load rows, consuming in ascending
    ''' order when positive and giving back in descending order when negative; returns True when the
    ''' rows are processed or none exist.
    ''' </summary>
    Public Shared Function SavePartsUsedIntoSequence(ByVal typBatchCardPartsUsed As cls_FML_BatchCardPartsUsed, _
    ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False


        Try

            Dim sSQL As String = ""
            Dim dtsLoadSeq As DataSet
            Dim typLoadSeq As cls_FML_BatchCardLoadSeq

            Dim sOrderBy As String = ""
            ' The variable holds the WHERE filter as well as the sort order, since both are passed
            ' together as the condition text.
            sOrderBy = " WHERE BatchCardPartsUsedID = " & typBatchCardPartsUsed.ID
            ' A positive amount takes usage from the earliest rows first; zero or negative usage
            ' is returned starting from the latest rows.
            If typBatchCardPartsUsed.UsedQty > 0 Then
                sOrderBy &= " ORDER BY SplitOriginalID, Sequence"
            Else
                sOrderBy &= " ORDER BY SplitOriginalID DESC, Sequence DESC"
            End If
            sSQL = GetSQL_FML_BatchCardLoadSeq(typConnection, sOrderBy)
            dtsLoadSeq = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case CType(typConnection.dbcConnector.DatasetIsEmpty(dtsLoadSeq), DBConnector.TrueFalseErrorType)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Try skips the success assignment below, so a query error returns False.
                    Exit Try
                Case DBConnector.TrueFalseErrorType.False

                    ' Amount still to distribute; it shrinks toward zero as rows absorb it, and a
                    ' zero amount updates no rows.
                    Dim fSeqUsedQty As Decimal = typBatchCardPartsUsed.UsedQty

                    For lRowCount As Integer = 0 To dtsLoadSeq.Tables(0).DefaultView.Count - 1

                        If fSeqUsedQty = 0 Then Exit For

                        typLoadSeq = New cls_FML_BatchCardLoadSeq
                        ' The row is read from the same DataSet, so the rows follow the ORDER BY
                        ' chosen above.
                        typLoadSeq = Populate_FML_BatchCardLoadSeq(dtsLoadSeq, typConnection, lRowCount)
                        ' Gives usage back to this row. For example, with UsedQty -5 and rows
                        ' holding SeqUsedQty 3 then 10, the first row drops to 0 leaving -2, then
                        ' the second drops to 8 leaving 0.
                        If typBatchCardPartsUsed.UsedQty < 0 Then
                            If typLoadSeq.SeqUsedQty < Math.Abs(fSeqUsedQty) Then
                                fSeqUsedQty += typLoadSeq.SeqUsedQty
                                typLoadSeq.SeqUsedQty = 0
                            Else
                                typLoadSeq.SeqUsedQty += fSeqUsedQty
                                fSeqUsedQty = 0
                            End If
                            ' Any row that gets usage returned is marked as no longer fully used,
                            ' even if some usage remains on it.
                            typLoadSeq.LoadFullyUsed = DBConnector.YesNoType.No
                        Else    'Add
                            ' A DoNotLoad row ends the positive pass, leaving the rest of the
                            ' amount on no row.
                            If typLoadSeq.DoNotLoad = DBConnector.YesNoType.Yes Then Exit For
                            If fSeqUsedQty <= 0 Then Exit For
                            ' The last load row for the part takes all remaining usage, even
                            ' past its Quantity, so SeqUsedQty can exceed SeqPickedQty and
                            ' Quantity goes negative.
                            If lRowCount = dtsLoadSeq.Tables(0).DefaultView.Count - 1 Then ' This is the last load batch that is ALWAYS allowed to go negative
                                ' For example, with UsedQty 12 and rows whose Quantity is 5, 4 and
                                ' 10, the first row takes 5 (7 left), the second takes 4 (3 left)
                                ' and the last takes 3; with only two rows, the second would take
                                ' all 7.
                                typLoadSeq.SeqUsedQty += fSeqUsedQty
                                fSeqUsedQty = 0
                            ElseIf fSeqUsedQty > typLoadSeq.Quantity Then
                                typLoadSeq.SeqUsedQty += typLoadSeq.Quantity
                                fSeqUsedQty -= typLoadSeq.Quantity
                            Else
                                typLoadSeq.SeqUsedQty += fSeqUsedQty
                                fSeqUsedQty = 0
                            End If

                        End If

                        ' Derived again after each change so that Quantity always equals picked
                        ' minus used; a negative value shows the row was over-consumed.
                        typLoadSeq.Quantity = typLoadSeq.SeqPickedQty - typLoadSeq.SeqUsedQty
                        If typLoadSeq.Quantity <= 0 Then
                            typLoadSeq.ThisLoadComplete = DBConnector.YesNoType.Yes
                        Else
                            typLoadSeq.ThisLoadComplete = DBConnector.YesNoType.No
                        End If
                        ' Each row is written as soon as it is adjusted, so a failure here leaves
                        ' earlier rows already updated, and Exit Try returns False.
                        bReturnValue = UpdateFML_BatchCardLoadSeq(typLoadSeq, typConnection)
                        If Not bReturnValue Then Exit Try

                    Next

                ' No load rows for the part: nothing to adjust, and the method still reports
                ' success.
                Case DBConnector.TrueFalseErrorType.True


            End Select

            ' Reached after the loop finishes or leaves early through Exit For, but not after Exit
            ' Try.
            bReturnValue = True


        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try


        Return bReturnValue

    End Function

    ''' <summary>
    ''' Applies typBatchPartsUsed.PickedQty as a change to SeqPickedQty, walking that part's load
    ''' rows from the latest back, and returns the result of the last row update.
    ''' </summary>
    Public Shared Function SavePickedQtyAlterIntoSequence(ByVal typBatchPartsUsed As cls_FML_BatchCardPartsUsed, _
    ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            Dim dtsLoadSeq As DataSet
            Dim typLoadSeq As cls_FML_BatchCardLoadSeq

            ' ALWAYS only deduct from the latest batches.  The first batches picked will ALWAYS be used first
            Dim fPickedQty As Decimal = typBatchPartsUsed.PickedQty
            ' Left False until an update runs, so it is the return value if no row is written.
            Dim bUpdated As Boolean
            sSQL = GetSQL_FML_BatchCardLoadSeq(typConnection, " WHERE BatchCardPartsUsedID = " & typBatchPartsUsed.ID & " ORDER BY SplitOriginalID DESC, Sequence DESC")
            dtsLoadSeq = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case CType(typConnection.dbcConnector.DatasetIsEmpty(dtsLoadSeq), DBConnector.TrueFalseErrorType)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' No load rows means nothing to adjust, which is treated as success.
                Case DBConnector.TrueFalseErrorType.True
                    Return True
                Case DBConnector.TrueFalseErrorType.False

                    ' The loop stops as soon as the whole change is applied or an update fails.
                    For lRowCount As Integer = 0 To dtsLoadSeq.Tables(0).Rows.Count - 1

                        typLoadSeq = New cls_FML_BatchCardLoadSeq
                        typLoadSeq = Populate_FML_BatchCardLoadSeq(dtsLoadSeq, typConnection, lRowCount)

                        ' An increase, or any change when there is only one row, goes in full to
                        ' the first row read, which is the latest because of the DESC sort.
                        If dtsLoadSeq.Tables(0).Rows.Count = 1 Or fPickedQty > 0 Then
                            typLoadSeq.SeqPickedQty += fPickedQty
                            fPickedQty = 0
                        ElseIf Math.Abs(fPickedQty) > typLoadSeq.Quantity Then
                            fPickedQty += typLoadSeq.Quantity
                            typLoadSeq.SeqPickedQty = typLoadSeq.SeqUsedQty
                        Else
                            ' The decrease fits within this row's remaining Quantity, so it is
                            ' applied here in full.
                            typLoadSeq.SeqPickedQty += fPickedQty
                            fPickedQty = 0
                        End If

                        ' Recomputed for each changed row; a row cut back to its used amount ends
                        ' at Quantity 0 and so is marked complete below.
                        typLoadSeq.Quantity = typLoadSeq.SeqPickedQty - typLoadSeq.SeqUsedQty
                        If typLoadSeq.Quantity <= 0 Then
                            typLoadSeq.ThisLoadComplete = DBConnector.YesNoType.Yes
                        Else
                            typLoadSeq.ThisLoadComplete = DBConnector.YesNoType.No
                        End If

                        bUpdated = UpdateFML_BatchCardLoadSeq(typLoadSeq, typConnection)
                        ' If the rows run out before the change reaches zero, the remainder is not
                        ' applied to any row.
                        If fPickedQty = 0 Or bUpdated = False Then Exit For

                    Next

            End Select

            ' Only the last update's outcome is returned, because any earlier failure would
            ' already have ended the loop.
            Return bUpdated

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
            ' An exception is reported and turned into False instead of being passed to the
            ' caller.
            Return False
        End Try

    End Function

End Class
