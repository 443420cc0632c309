' Loads, rebuilds and writes the extra charge lines attached to a consignment, moving them between
' database rows, a DataSet and the consignment's ExtraChargeLines array. Reading runs
' GetConsignmentExtraCharges, then GetSQL_TMS_ConsignmentExtraCharges, then the connector's
' DataSet, then PopulateExtraChargeLines, which turns each row into an object through
' Populate_TMS_ConsignmentExtraCharges and replaces the array in place. Saving runs the other way:
' SaveConsignmentExtraChargeLines deletes the consignment's stored rows and inserts one row per
' array element through GetSQL_Insert_TMS_ConsignmentExtraCharges, writing each new identity back.
' The state shared across calls is the consignment object and the connection variables, whose
' connector runs the SQL and whose handler reports errors; every method catches its own exceptions
' and none rethrows.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports System.Reflection

''' <summary>
''' All members are Shared, so the class holds no state of its own; everything it reads or changes
''' lives on the consignment object passed in or in the database reached through the connection
''' variables.
''' </summary>
Public Class clsConsignmentExtraCharge
    ''' <summary>
    ''' Picks which table the SELECT reads from; only ConsignmentTemplateExtraCharges (2) switches
    ''' to the template table, and any other value, including values outside the enum, falls back to
    ''' TMS_ConsignmentExtraCharges.
    ''' </summary>
    Public Enum EnumConsignmentExtraChargesTable
        ConsignmentExtraCharges = 1
        ConsignmentTemplateExtraCharges = 2
    End Enum


    ''' <summary>
    ''' Replaces the stored extra charge rows of a consignment with the contents of its
    ''' ExtraChargeLines array, returning False as soon as any SQL statement fails or an exception
    ''' is caught, and True otherwise. Statements already run before a failure are not undone here.
    ''' </summary>
    Public Shared Function SaveConsignmentExtraChargeLines(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim i As Integer

            ' Nothing means "no change": the stored rows are left exactly as they are. An empty
            ' array is different: it passes this check, so for a saved consignment all rows are
            ' deleted and none inserted.
            If typConsignment.ExtraChargeLines Is Nothing Then
                Return True
            End If

            ' If extra charge lines already exist for this consignment then delete them
            ' and re-enter the details again.
            If typConsignment.ID > 0 Then
                ' Consignments with ID 0 or less skip the delete, since they have no stored rows
                ' to clear. The delete covers every row with this ConsignmentID, whatever its
                ' ConsignmentContainerID, so the array must hold every line that should survive
                ' the save.
                sSQL = " DELETE FROM TMS_ConsignmentExtraCharges WHERE ConsignmentID = " & typConsignment.ID & vbCrLf
                ' Stopping here means no insert runs against a table that still holds the old
                ' rows, which would otherwise leave each line stored twice.
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    Return False
                End If
            End If

            ' Save new extra charge line details
            For i = 0 To typConsignment.ExtraChargeLines.Length - 1
                ' Each line is stamped with the owning consignment's ID before its INSERT is
                ' built, so lines copied from another consignment or from a template end up
                ' attached to this one.
                typConsignment.ExtraChargeLines(i).ConsignmentID = typConsignment.ID
                ' If building the statement throws, the text returned is the LogCriticalError
                ' call, and it is that call which ExecTransaction then runs.
                sSQL = GetSQL_Insert_TMS_ConsignmentExtraCharges(typConsignment.ExtraChargeLines(i), typConnection)
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    Return False
                End If
                ' The INSERT leaves ID to the database, so the generated key is read straight
                ' after each insert and stored on the line, keeping the in-memory objects in step
                ' with their rows for any later update.
                typConsignment.ExtraChargeLines(i).ID = typConnection.dbcConnector.Identity
            Next i
            Return True
        Catch ex As Exception
            ' Errors are reported through the shared handler as critical, and the False return
            ' lets the caller abandon the rest of its save.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the consignment's ExtraChargeLines from the first table of the DataSet, one element
    ''' per row in row order. The array is always reset first, so a DataSet with no tables or no
    ''' rows leaves an empty array rather than the previous lines, and the result is True in both
    ''' cases.
    ''' </summary>
    Public Shared Function PopulateExtraChargeLines(ByVal dtsDataset As DataSet, typTMS_Consignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As Boolean
        ' ************************************************************************************************
        '   Description     :     Used to load all ExtraChargeLines for a given consignment
        '   Returns         :     Boolean
        ' ************************************************************************************************
        Try
            ' Counts the rows converted so far and is the index where the next converted row is
            ' stored, so it always equals the array length before the ReDim.
            Dim i As Integer

            ' Reset the ExtraChargeLines array.
            ReDim typTMS_Consignment.ExtraChargeLines(-1)

            With dtsDataset

                ' Make sure the Dataset has been populated.
                If .Tables.Count < 1 Then
                    ' A DataSet with no tables, such as the New DataSet returned by
                    ' GetConsignmentExtraCharges after an exception, counts as "no charges", not
                    ' as an error.
                    Return True
                End If

                ' Reaching this point means Tables(0) exists, so reading its row count cannot
                ' fail.
                If .Tables(0).Rows.Count = 0 Then
                    Return True
                End If

                ' Get the information from our dataset.
                For Each rowCharge As DataRow In dtsDataset.Tables(0).Rows

                    ' Add the charge contained in this row to the ExtraChargeLines array
                    ReDim Preserve typTMS_Consignment.ExtraChargeLines(typTMS_Consignment.ExtraChargeLines.Length)
                    ' The array grows by one each pass: with three rows the length goes 0 to 1 to
                    ' 2 to 3, and the rows land at indexes 0, 1 and 2. A row that fails to convert
                    ' still yields an object, partly filled, so the array length always matches
                    ' the row count.
                    typTMS_Consignment.ExtraChargeLines(i) = Populate_TMS_ConsignmentExtraCharges(rowCharge, typConnection)

                    ' Increment our counter & get next row
                    i = i + 1

                Next rowCharge

            End With

            ' Marks every row as unchanged, so any later check of the DataSet for changes starts
            ' from this loaded state.
            dtsDataset.AcceptChanges()
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the extra charge lines of a consignment that are not tied to a container, returns them
    ''' as a DataSet, and as a side effect replaces the consignment's ExtraChargeLines with the same
    ''' rows. The table read depends on eTableType; both tables are queried by the same
    ''' ConsignmentID column.
    ''' </summary>
    Public Shared Function GetConsignmentExtraCharges(ByVal typTMS_Consignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, Optional eTableType As EnumConsignmentExtraChargesTable = EnumConsignmentExtraChargesTable.ConsignmentExtraCharges, Optional ByVal bDoNotShowZeroRecords As Boolean = False) As DataSet
        Dim sSQL As String = ""
        Dim sCondition As String = ""

        Try
            ' Example: for ID 42 with bDoNotShowZeroRecords True the condition becomes " WHERE
            ' ConsignmentID = 42 AND ConsignmentID <> 0  AND ConsignmentContainerID = 0 ".
            sCondition = " WHERE ConsignmentID = " & typTMS_Consignment.ID
            ' The extra test only matters when the consignment ID is 0: it then contradicts the
            ' first test, so no rows come back instead of every row stored with ConsignmentID 0.
            If bDoNotShowZeroRecords = True Then sCondition = sCondition & " AND ConsignmentID <> 0 "

            ' Container-level charges are excluded, so only lines with ConsignmentContainerID 0
            ' reach the DataSet and the ExtraChargeLines array.
            sCondition = sCondition & " AND ConsignmentContainerID = 0 "

            ' The condition starts with WHERE and is appended to the end of the SELECT, so it must
            ' stay a complete WHERE clause.
            sSQL = GetSQL_TMS_ConsignmentExtraCharges(sCondition, typConnection, eTableType)
            GetConsignmentExtraCharges = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A result of -1 is handled as a failed query: the connector's stored error is
            ' reported and an empty table with the expected columns replaces whatever came back,
            ' so callers binding to the DataSet still find Tables(0).
            If CInt(typConnection.dbcConnector.DatasetIsEmpty(GetConsignmentExtraCharges)) = -1 Then
                ' Initialise an empty dataset.
                GetConsignmentExtraCharges = InitialiseConsignmentExtraChargesDataset(typConnection)
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' Runs on every path that reaches here, including the replacement empty DataSet,
            ' before the rows are copied into the consignment.
            gcmlFunction.SetDefault(GetConsignmentExtraCharges, "")

            ' The Boolean from this call is not checked; a failure there is only seen through the
            ' handler's report, and the DataSet is returned either way.
            PopulateExtraChargeLines(GetConsignmentExtraCharges, typTMS_Consignment, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception yields a DataSet with no tables, not Nothing, so callers that only
            ' check for Nothing go on and must test Tables.Count themselves.
            Return New DataSet()
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty DataSet whose single table has the column names the SELECT returns, with
    ''' typed columns, so code that reads Tables(0) by column name, such as
    ''' Populate_TMS_ConsignmentExtraCharges, works on it the same way as on a loaded result.
    ''' </summary>
    Public Shared Function InitialiseConsignmentExtraChargesDataset(ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim dtsDataSet As New DataSet()
            ' The table is named "Table" and added first, so it is the Tables(0) that every reader
            ' in this class looks at.
            dtsDataSet.Tables.Add(New DataTable("Table"))
            'ID
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("ID", GetType(Long)))
            'ConsignmentID
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
            'ChargeID
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("ChargeID", GetType(Long)))
            'GLAccountID
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("GLAccountID", GetType(Long)))
            'Description
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Description", GetType(String)))
            'Priority
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Priority", GetType(Integer)))
            'Quantity
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Quantity", GetType(Double)))
            'FixedAmount
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("FixedAmount", GetType(Double)))
            'Rate 
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Rate", GetType(Double)))
            'TaxID
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("TaxID", GetType(Long)))
            'TaxAmount
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("TaxAmount", GetType(Double)))
            'Total
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Total", GetType(Double)))
            'Comment
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Comment", GetType(String)))
            'Override
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Override", GetType(Integer)))
            'ApplyFuelLevy
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("ApplyFuelLevy", GetType(Integer)))
            'Code
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("Code", GetType(String)))
            'AutoPopulated
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("AutoPopulated", GetType(Integer)))
            'AutoPopulatedByContext
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("AutoPopulatedByContext", GetType(Integer)))
            'AutoPopulatedLinkID
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("AutoPopulatedLinkID", GetType(Long)))
            'ConsignmentContainerID
            dtsDataSet.Tables(0).Columns.Add(New DataColumn("ConsignmentContainerID", GetType(Long)))

            ' Column order differs from the SELECT, which does not matter here because every
            ' reader in this class looks columns up by name.
            Return dtsDataSet
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Unlike GetConsignmentExtraCharges, this method returns Nothing on an exception, so a
            ' caller that uses the result directly would then fail on a null DataSet.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies one row of the extra charge query into a new line object, with each field read by
    ''' column name. Any exception, such as a missing column or a DBNull in a field converted to a
    ''' number, is reported, and the object comes back filled only up to the failing field; the rest
    ''' keep their defaults.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentExtraCharges(rowCharge As DataRow, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentExtraCharges
        Dim typConsignmentExtraCharge As New cls_TMS_ConsignmentExtraCharges
        Try
            With rowCharge
                ' Numeric fields are assigned straight from the row's Object values, relying on
                ' Visual Basic's implicit conversion to each property's type.
                typConsignmentExtraCharge.ID = .Item("ID")
                typConsignmentExtraCharge.ConsignmentID = .Item("ConsignmentID")
                typConsignmentExtraCharge.ChargeID = .Item("ChargeID")
                ' Description, Comment and Code go through ToString, so a DBNull there becomes an
                ' empty string instead of throwing.
                typConsignmentExtraCharge.Description = .Item("Description").ToString
                typConsignmentExtraCharge.Priority = .Item("Priority")
                typConsignmentExtraCharge.Quantity = .Item("Quantity")
                typConsignmentExtraCharge.FixedAmount = .Item("FixedAmount")
                typConsignmentExtraCharge.Rate = .Item("Rate")
                typConsignmentExtraCharge.TaxID = .Item("TaxID")
                typConsignmentExtraCharge.TaxAmount = .Item("TaxAmount")
                typConsignmentExtraCharge.Total = .Item("Total")
                typConsignmentExtraCharge.Comment = .Item("Comment").ToString
                typConsignmentExtraCharge.Override = .Item("Override")
                ' Code comes from the GenerateMLFieldStatement column of the SELECT, not from the
                ' extra charge table itself, which is why the insert and update statements never
                ' write it.
                typConsignmentExtraCharge._ChargeCode = .Item("Code").ToString
                typConsignmentExtraCharge.GLAccountID = .Item("GLAccountID")

                ' The auto-population fields and ConsignmentContainerID are read after
                ' GLAccountID, so a failure in any earlier field leaves all of them at their
                ' defaults.
                typConsignmentExtraCharge.AutoPopulated = .Item("AutoPopulated")
                typConsignmentExtraCharge.AutoPopulatedByContext = .Item("AutoPopulatedByContext")
                typConsignmentExtraCharge.AutoPopulatedLinkID = .Item("AutoPopulatedLinkID")
                typConsignmentExtraCharge.ConsignmentContainerID = .Item("ConsignmentContainerID")
                ' ApplyFuelLevy is read from the joined ExtraCharge row (CHRG), so it reflects the
                ' charge definition at load time and, like Code, is not saved back with the line.
                typConsignmentExtraCharge._ApplyFuelLevy = .Item("ApplyFuelLevy")

            End With
        Catch ex As Exception
            ' Nothing is rethrown, so PopulateExtraChargeLines still adds the returned object to
            ' its array and keeps going.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returned on both paths; the caller cannot tell a fully read row from a partly read one.
        Return typConsignmentExtraCharge
    End Function

    ''' <summary>
    ''' Builds the SELECT for extra charge lines: the line columns from the chosen table, plus a
    ''' language-dependent Code and the ApplyFuelLevy flag from the charge definition, followed by
    ''' the caller's condition. On an exception the result is instead a call to LogCriticalError
    ''' naming this method, so whoever runs the text logs the failure.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentExtraCharges(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional eTableType As EnumConsignmentExtraChargesTable = EnumConsignmentExtraChargesTable.ConsignmentExtraCharges) As String
        GetSQL_TMS_ConsignmentExtraCharges = ""
        Try
            Dim sTableName As String = ""
            ' Only the template value picks the template table; the same column list is used for
            ' both tables, so each must have every E column selected below.
            If eTableType = EnumConsignmentExtraChargesTable.ConsignmentTemplateExtraCharges Then
                sTableName = "TMS_ConsignmentTemplateExtraCharges"
            Else
                sTableName = "TMS_ConsignmentExtraCharges"
            End If

            GetSQL_TMS_ConsignmentExtraCharges = " SELECT " & vbCrLf
            'ID
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "  E.[ID] " & vbCrLf
            'ConsignmentID
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[ConsignmentID] " & vbCrLf
            'ChargeID
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[ChargeID] " & vbCrLf
            ' The multi-language Code column is built by the handler from the CHRG and CHRG_ML
            ' aliases of the join below. Description is appended next with no leading comma, so
            ' the text returned here has to supply the separator after the Code column.
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "CHRG", "CHRG_ML", "Code")
            'Description
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & " E.[Description] " & vbCrLf
            'Priority
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[Priority] " & vbCrLf
            'Quantity
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[Quantity] " & vbCrLf
            'FixedAmount
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[FixedAmount] " & vbCrLf
            'Rate
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[Rate] " & vbCrLf
            'TaxAmount
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[TaxAmount] " & vbCrLf
            'TaxID
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[TaxID] " & vbCrLf
            'Total
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[Total] " & vbCrLf
            'Comment
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[Comment] " & vbCrLf
            'Override
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[Override] " & vbCrLf
            'GLAccountID
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[GLAccountID] " & vbCrLf
            'AutoPopulated
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[AutoPopulated] " & vbCrLf
            'AutoPopulatedByContext
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[AutoPopulatedByContext] " & vbCrLf
            'AutoPopulatedLinkID 
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[AutoPopulatedLinkID] " & vbCrLf
            'ConsignmentContainerID
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", E.[ConsignmentContainerID] " & vbCrLf
            'ApplyFuelLevy
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & ", CHRG.[ApplyFuelLevy] " & vbCrLf

            ' No line break comes before FROM, so the last selected column ends with a space to
            ' keep the two words apart.
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & " FROM "
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "   [" & sTableName & "] AS [E]"
            ' An INNER JOIN means a line whose ChargeID has no matching ExtraCharge row is left
            ' out of the result, and so never reaches the ExtraChargeLines array.
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "   INNER JOIN " & vbCrLf
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "   ( " & vbCrLf
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "       [ExtraCharge] AS [CHRG] " & vbCrLf
            ' The language table is LEFT JOINed inside the brackets, so a charge with no
            ' translation still comes back, with its CHRG_ML columns null.
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "       LEFT JOIN " & vbCrLf
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "       [ExtraCharge_ML] AS [CHRG_ML]" & vbCrLf
            ' Only the translation for the handler's current language can match, which keeps at
            ' most one CHRG_ML row per charge as long as each charge has one row per language.
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "       ON (CHRG.ID = CHRG_ML.ExtraChargeID AND CHRG_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbCrLf
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & "   ) " & vbCrLf
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges + "   ON E.ChargeID = CHRG.ID" & vbCrLf

            ' Appended with nothing in between, so the condition must begin with its own WHERE and
            ' leading space, as GetConsignmentExtraCharges supplies.
            GetSQL_TMS_ConsignmentExtraCharges = GetSQL_TMS_ConsignmentExtraCharges & sCondition

        Catch ex As Exception
            ' The caller receives this statement instead of a SELECT; running it with a DataSet
            ' call gives no usable rows.
            GetSQL_TMS_ConsignmentExtraCharges = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT for one line into TMS_ConsignmentExtraCharges, always that table whatever
    ''' eTableType a read used, with the column list and VALUES list in the same order. ID is left
    ''' out so the database generates it; Code and ApplyFuelLevy are left out because they belong to
    ''' the charge definition. On an exception the text is a LogCriticalError call instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentExtraCharges(ByVal typTMS_ConsignmentExtraCharges As cls_TMS_ConsignmentExtraCharges, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_ConsignmentExtraCharges = ""
        Try
            With typTMS_ConsignmentExtraCharges
                GetSQL_Insert_TMS_ConsignmentExtraCharges = " INSERT INTO [TMS_ConsignmentExtraCharges] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ( "
                ' The columns here and the values below are matched by position only, so adding or
                ' moving a column means changing both lists in the same place.
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & "  [ConsignmentID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [ChargeID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Description] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Priority] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Quantity] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [FixedAmount] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Rate] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [TaxID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [TaxAmount] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Total] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Comment] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Override] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [GLAccountID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [AutoPopulated] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [AutoPopulatedByContext] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [AutoPopulatedLinkID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [ConsignmentContainerID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ) "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " VALUES "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ( "
                'ConsignmentID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & "  " & .ConsignmentID
                'ChargeID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .ChargeID
                'Description
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                'Priority
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .Priority
                'Quantity
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .Quantity
                'FixedAmount
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .FixedAmount
                'Rate
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .Rate
                'TaxID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .TaxID
                'TaxAmount
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .TaxAmount
                'Total
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .Total
                'Comment
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                'Override
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .Override
                'GLAccountID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .GLAccountID
                'AutoPopulated
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .AutoPopulated
                'AutoPopulatedByContext
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .AutoPopulatedByContext
                'AutoPopulatedLinkID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .AutoPopulatedLinkID
                'ConsignmentContainerID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .ConsignmentContainerID
                ' Numeric values are joined into the text as plain literals with no quoting, while
                ' Description and Comment go through Str2SQL.
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ) "
            End With

        Catch ex As Exception
            ' SaveConsignmentExtraChargeLines runs whatever text comes back, so on this path it
            ' runs the logging call rather than an insert.
            GetSQL_Insert_TMS_ConsignmentExtraCharges = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every stored column of one line, found by its ID, with the
    ''' object's current values; Code and ApplyFuelLevy are not written. The line's ID must already
    ''' match its row, for example as set after an insert in SaveConsignmentExtraChargeLines, or the
    ''' statement matches no rows.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentExtraCharges(ByVal typTMS_ConsignmentExtraCharges As cls_TMS_ConsignmentExtraCharges, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_ConsignmentExtraCharges = ""
        Try
            With typTMS_ConsignmentExtraCharges
                ' Unlike the save, which deletes and reinserts every line, this statement changes
                ' a single existing row and keeps its ID.
                GetSQL_Update_TMS_ConsignmentExtraCharges = " UPDATE [TMS_ConsignmentExtraCharges] "
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & " SET "
                'ConsignmentID
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & " [ConsignmentID] = " & .ConsignmentID
                'ChargeID
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [ChargeID] = " & .ChargeID
                'Description
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                'Priority
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [Priority] = " & .Priority
                'Quantity
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [Quantity] = " & .Quantity
                'FixedAmount
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [FixedAmount] = " & .FixedAmount
                'Rate
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [Rate] = " & .Rate
                'TaxID
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [TaxID] = " & .TaxID
                'TaxAmount
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [TaxAmount] = " & .TaxAmount
                'Total
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [Total] = " & .Total
                'Comment
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                'Override
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [Override] = " & .Override
                'GLAccountID
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [GLAccountID] = " & .GLAccountID
                'AutoPopulated
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [AutoPopulated] = " & .AutoPopulated
                'AutoPopulatedByContext
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [AutoPopulatedByContext] = " & .AutoPopulatedByContext
                'AutoPopulatedLinkID
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [AutoPopulatedLinkID] = " & .AutoPopulatedLinkID
                'ConsignmentContainerID
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & ", [ConsignmentContainerID] = " & .ConsignmentContainerID
                ' The WHERE clause holds only the row's ID, so changing ConsignmentID through this
                ' statement moves the line to another consignment.
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & " WHERE "
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & " [ID] "
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & " = "
                ' An ID of 0, as on a line never inserted, matches no row, and the statement then
                ' changes nothing.
                GetSQL_Update_TMS_ConsignmentExtraCharges = GetSQL_Update_TMS_ConsignmentExtraCharges & .ID

            End With

        Catch ex As Exception
            ' As in the other builders, the failure text is itself SQL, so running it logs the
            ' error instead of updating anything.
            GetSQL_Update_TMS_ConsignmentExtraCharges = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
