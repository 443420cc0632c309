' Builds, runs and reads back the SQL for withholding-tax rows tied to a reference record, and
' drives the grid where users edit those rows. Shared methods turn a grid's DataView into a list
' and generate a delete-then-insert script, which SaveWithholdingTax runs as one transaction.
' Saved rows and totals are loaded back through the same SELECT builders. Instance members hold a
' grid and a connection, both set by SetTableStyle_WithholdingTax, which also wires the tax-code
' lookup and amount handlers. Those handlers read _typConnection, so the table style must be set
' up on the same instance first. Errors go to the connection's handler and are not thrown to the
' caller.
Imports ICSGrid
Imports ManageParameters

Public Class clsWithholdingTax

    ''' <summary>
    ''' Set by SetTableStyle_WithholdingTax to the grid whose column styles this instance built.
    ''' </summary>
    Private _grdGrid As DataGrid
    ''' <summary>
    ''' Assigned in SetTableStyle_WithholdingTax before any handler is attached, which is what lets
    ''' every instance handler use it for lookups, parameters and error reporting.
    ''' </summary>
    Private _typConnection As clsConnectionVars

#Region "CRUD Methods"

#Region "Class Methods"

#Region "Populate Methods"

    ''' <summary>
    ''' Maps one row of a dataset shaped like GetSQL_FMS_WithholdingTax's output into a new object,
    ''' and lRow picks the row. An empty dataset returns a blank object, and a dataset error is
    ''' reported. Values are assigned by implicit conversion, so a NULL column or an out-of-range
    ''' lRow throws and is reported, and the object comes back filled only up to that point.
    ''' </summary>
    Public Shared Function Populate_FMS_WithholdingTax(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_WithholdingTax
        Dim typFMS_WithholdingTax As New cls_FMS_WithholdingTax

        Try
            ' DatasetIsEmpty gives a three-way result: True for no rows, False for data, and Error
            ' when the connector recorded a failure.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.[True]
                    'do nothing
                Case DBConnector.TrueFalseErrorType.[False]
                    Dim drwRow As DataRow
                    drwRow = dtsDataset.Tables(0).Rows(lRow)
                    With typFMS_WithholdingTax
                        .ID = drwRow("ID")
                        .RefType = drwRow("RefType")
                        .RefID = drwRow("RefID")
                        .TaxID = drwRow("TaxID")
                        .TaxRate = drwRow("TaxRate")
                        .WTAmount = drwRow("WTAmount")
                        .PaymentAmount = drwRow("PaymentAmount")
                        .InvoiceID = drwRow("InvoiceID")

                        ' TaxCode and TaxDesc come only from the SELECT's join to Param, not from
                        ' FMS_WithholdingTax itself, so a dataset from another query fails at this
                        ' point.
                        ._TaxCode = drwRow("TaxCode")
                        ._TaxDesc = drwRow("TaxDesc")
                    End With
                    drwRow = Nothing
                Case DBConnector.TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_WithholdingTax
    End Function

#End Region

#Region "Delete Methods"

    ''' <summary>
    ''' Builds the statement that removes every withholding-tax row of one reference, keyed by both
    ''' RefID and RefType, so the same RefID under another type is untouched. For lRefID 42 and a
    ''' type whose value is 3 the text is DELETE FROM FMS_WithholdingTax WHERE RefID = 42 AND
    ''' RefType = 3. A non-empty sSQL_RefID is spliced in verbatim in place of lRefID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_WithholdingTax(ByVal lRefID As Long, ByVal eType As eWTReferenceType, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_RefID As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = "DELETE FROM FMS_WithholdingTax WHERE RefID = "

            If sSQL_RefID = "" Then
                sSQL &= lRefID & " AND RefType = " & Val(eType) & vbNewLine
            Else
                sSQL &= sSQL_RefID & " AND RefType = " & Val(eType) & vbNewLine
            End If

        Catch ex As Exception
            ' On failure the returned SQL becomes a LogCriticalError call, so a batch that
            ' includes it runs that call and not a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Insert Methods"
    ''' <summary>
    ''' Builds one INSERT from the object's fields and leaves out ID, so the table supplies it.
    ''' Values are concatenated unquoted, so every field is written as a number. When sSQL_RefID is
    ''' given it replaces .RefID verbatim, as in the delete builder, so both statements point at the
    ''' same reference.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_WithholdingTax(ByVal typFMS_WithholdingTax As cls_FMS_WithholdingTax, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_RefID As String = "") As String
        Dim sSQL As String = ""

        Try

            With typFMS_WithholdingTax
                sSQL = " INSERT INTO [FMS_WithholdingTax] "
                sSQL &= " ( "
                sSQL &= "  [RefType] "
                sSQL &= ", [RefID] "
                sSQL &= ", [TaxID] "
                sSQL &= ", [TaxRate] "
                sSQL &= ", [WTAmount] "
                sSQL &= ", [PaymentAmount] "
                sSQL &= ", [InvoiceID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' RefType is written as its integer value, which matches the numeric RefType used
                ' by the delete and select conditions.
                sSQL &= "  " & CInt(.RefType)
                If sSQL_RefID = "" Then
                    sSQL &= ", " & .RefID
                Else
                    sSQL &= ", " & sSQL_RefID
                End If
                sSQL &= ", " & .TaxID
                sSQL &= ", " & .TaxRate
                sSQL &= ", " & .WTAmount
                sSQL &= ", " & .PaymentAmount
                sSQL &= ", " & .InvoiceID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Save Methods"

    ''' <summary>
    ''' Produces a replace-all script: the delete for the reference first, then one insert per list
    ''' item, separated by blank lines. When bIsWithholdingTax is False the script holds only the
    ''' delete, which clears any rows saved earlier, and an empty list has the same effect. If
    ''' building fails, the handler is told and an empty string is returned.
    ''' </summary>
    Public Shared Function GetSQL_SaveWithholdingTax(ByVal bIsWithholdingTax As Boolean, ByVal lRefID As Long, ByVal eType As eWTReferenceType, typWithholdingTax As List(Of cls_FMS_WithholdingTax), ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_RefID As String = "") As String
        Dim sSQL As String = ""

        Try
            Dim sSubSQL As String = ""

            ' Deleting first means that saving again replaces the earlier rows, so no duplicates
            ' are added beside them.
            sSubSQL = GetSQL_Delete_FMS_WithholdingTax(lRefID, eType, typConnection, sSQL_RefID) & vbNewLine & vbNewLine

            If bIsWithholdingTax Then
                ' Each item's RefID is overwritten from lRefID before its insert is built. Objects
                ' read from the grid carry no RefID, and this ties them to the reference.
                For Each typWT As cls_FMS_WithholdingTax In typWithholdingTax
                    typWT.RefID = lRefID & vbNewLine
                    sSubSQL &= GetSQL_Insert_FMS_WithholdingTax(typWT, typConnection, sSQL_RefID) & vbNewLine & vbNewLine
                Next
            End If

            sSQL = sSubSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "GetRecordsSQL Methods"

    ''' <summary>
    ''' Returns the base SELECT over FMS_WithholdingTax joined to Param for the tax code and
    ''' description. sCondition is appended as raw text, so it must start with its own WHERE and use
    ''' the WT alias. Because the join is INNER, a row whose TaxID has no Param record is left out.
    ''' </summary>
    Public Shared Function GetSQL_FMS_WithholdingTax(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "

            sSQL &= "  WT.[ID] "
            sSQL &= ", WT.[RefType] "
            sSQL &= ", WT.[RefID] "
            sSQL &= ", WT.[TaxID] "
            sSQL &= ", Tax.Code AS [TaxCode] "
            sSQL &= ", Tax.Description AS [TaxDesc] "
            sSQL &= ", WT.[TaxRate] "
            sSQL &= ", WT.[WTAmount] "
            sSQL &= ", WT.[PaymentAmount] "
            sSQL &= ", WT.[InvoiceID] "

            sSQL &= " FROM [FMS_WithholdingTax] AS WT "
            sSQL &= " INNER JOIN Param AS Tax ON WT.TaxID = Tax.ID "

            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Totals follow the same pattern, with sCondition appended raw. SUM over no matching rows
    ''' still yields one row with NULL totals, which GetTotalWithholdingTax checks for.
    ''' </summary>
    Public Shared Function GetSQL_Total_WithholdingTax(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "

            sSQL &= "  Sum(WT.[WTAmount]) AS WTAmount "
            sSQL &= ", Sum(WT.[PaymentAmount]) AS PaymentAmount "

            sSQL &= " FROM [FMS_WithholdingTax] AS WT "

            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region


#Region "Saving Methods"

    ''' <summary>
    ''' Runs the script from GetSQL_SaveWithholdingTax as one transaction, so the delete and the
    ''' inserts succeed or fail together. Returns False when the connector reports failure or an
    ''' exception is raised, and True otherwise.
    ''' </summary>
    Public Shared Function SaveWithholdingTax(ByVal bIsWithholdingTax As Boolean, ByVal lRefID As Long, ByVal eType As eWTReferenceType, typWithholdingTax As List(Of cls_FMS_WithholdingTax), ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_RefID As String = "") As Boolean
        Try
            Dim sTransaction As String = ""

            sTransaction &= GetSQL_SaveWithholdingTax(bIsWithholdingTax, lRefID, eType, typWithholdingTax, typConnection, sSQL_RefID)

            If typConnection.dbcConnector.ExecTransaction(sTransaction) = False Then Return False

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

#End Region


#End Region

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Reads the grid's DataView back into objects for saving. Rows whose TaxID is zero or not
    ''' numeric are skipped, so blank rows left in the grid are not saved. ID and RefID are not set
    ''' here, and SaveWithholdingTax fills RefID. A grid with no DataView, or any exception, gives
    ''' an empty list, because the result is replaced only after the loop finishes.
    ''' </summary>
    Public Shared Function GetWithholdingTax(ByVal grdGrid As StdGrid, ByVal eRefType As eWTReferenceType, typConnection As clsConnectionVars) As List(Of cls_FMS_WithholdingTax)
        Dim typResult As New List(Of cls_FMS_WithholdingTax)

        Try
            Dim dtvGrid As DataView = CType(grdGrid.DataSource, DataView)

            If IsNothing(dtvGrid) Then Return typResult

            Dim typList As New List(Of cls_FMS_WithholdingTax)

            Dim typWT As cls_FMS_WithholdingTax

            For iLoop As Integer = 0 To dtvGrid.Count - 1
                If Val(dtvGrid(iLoop).Item("TaxID").ToString) > 0 Then
                    typWT = New cls_FMS_WithholdingTax

                    With typWT
                        ' The cell goes through ToString and Val, so an empty or DBNull cell
                        ' becomes 0 and does not throw.
                        .PaymentAmount = Val(dtvGrid(iLoop).Item("PaymentAmount").ToString)
                        .RefType = eRefType
                        .TaxID = Val(dtvGrid(iLoop).Item("TaxID").ToString)
                        .TaxRate = Val(dtvGrid(iLoop).Item("TaxRate").ToString)
                        .WTAmount = Val(dtvGrid(iLoop).Item("WTAmount").ToString)
                        .InvoiceID = Val(dtvGrid(iLoop).Item("InvoiceID").ToString)
                    End With

                    typList.Add(typWT)
                End If
            Next

            typResult = typList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function


    ''' <summary>
    ''' Loads the saved rows for one reference and type by reusing the SELECT builder and calling
    ''' Populate_FMS_WithholdingTax per row, so each item also carries its tax code and description.
    ''' No rows, a dataset error or an exception all yield an empty list, and an error is also
    ''' reported.
    ''' </summary>
    Public Shared Function GetWithholdingTax(ByVal lRefID As Long, ByVal eRefType As eWTReferenceType, typConnection As clsConnectionVars) As List(Of cls_FMS_WithholdingTax)
        Dim typResult As New List(Of cls_FMS_WithholdingTax)

        Try
            Dim typList As New List(Of cls_FMS_WithholdingTax)

            Dim typWT As cls_FMS_WithholdingTax
            Dim dts As DataSet
            Dim sSQL As String = ""
            Dim sCondition As String = " WHERE WT.RefID = " & lRefID & " AND WT.RefType = " & Val(eRefType)

            sSQL = GetSQL_FMS_WithholdingTax(typConnection, sCondition)

            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.[True]
                    'do nothing
                Case DBConnector.TrueFalseErrorType.[False]
                    For iRow As Integer = 0 To dts.Tables(0).Rows.Count - 1
                        typWT = Populate_FMS_WithholdingTax(dts, typConnection, iRow)
                        typList.Add(typWT)
                    Next
                Case DBConnector.TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            typResult = typList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function

    ''' <summary>
    ''' Writes the summed withholding and payment amounts for one reference and type into the two
    ''' ByRef arguments. They are assigned only when the sum is not NULL, so with no saved rows the
    ''' caller's values are left unchanged and should be set to zero beforehand.
    ''' </summary>
    Public Shared Sub GetTotalWithholdingTax(ByVal lRefID As Long, eType As eWTReferenceType, ByRef decTotalWithholdingTax As Decimal, ByRef decTotalPaymentAmount As Decimal, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition = " WHERE WT.RefID = " & lRefID
            sCondition &= " AND WT.RefType = " & CInt(eType)
            sSQL = GetSQL_Total_WithholdingTax(typConnection, sCondition)
            Dim dts As DataSet
            With typConnection.dbcConnector
                dts = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dts)
                    Case DBConnector.TrueFalseErrorType.[False]
                        Dim drw = dts.Tables(0)
                        ' Only WTAmount is tested for NULL. Both sums come from the same rows, so
                        ' they are NULL together.
                        If IsDBNull(drw.Rows(0).Item("WTAmount")) = False Then
                            decTotalWithholdingTax = drw.Rows(0).Item("WTAmount")
                            decTotalPaymentAmount = drw.Rows(0).Item("PaymentAmount")
                        End If
                        drw = Nothing
                    Case DBConnector.TrueFalseErrorType.True
                        'Do Nothing
                    Case DBConnector.TrueFalseErrorType.[Error]
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        Exit Sub
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an empty DataView whose column names match both the SELECT and the table style's
    ''' mappings. The table is named Table so that MappingName "Table" applies to it. It is used
    ''' when there is no saved reference to load.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As clsConnectionVars) As DataView
        Dim dtsData As New DataSet
        Try
            If dtsData.Tables("Table") Is Nothing Then
                dtsData.Tables.Add("Table")
            End If

            With dtsData.Tables("Table").Columns
                .Add("ID", GetType(Long))
                .Add("TaxCode", GetType(String))
                .Add("TaxDesc", GetType(String))
                .Add("TaxRate", GetType(Decimal))
                .Add("TaxID", GetType(Long))
                .Add("WTAmount", GetType(Decimal))
                .Add("PaymentAmount", GetType(Decimal))
                .Add("InvoiceID", GetType(Long))
            End With

            gcmlFunction.SetDefault(dtsData, "Table")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New DataView(dtsData.Tables(0))
    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' Recomputes the current row's withholding amount as the payment amount is typed, as payment
    ''' times rate percent. A payment of 500 at a rate of 10 gives 500 * 0.1 = 50. The editing
    ''' TextBox is hosted in the grid, so its Parent is the grid. Nothing happens when there is no
    ''' current row.
    ''' </summary>
    Private Sub WithholdingTaxPaymentAmount_Changed(sender As Object, e As EventArgs)
        Try
            Dim txtPaymentAmount As TextBox = CType(sender, TextBox)
            Dim grdGrid As StdGrid = CType(txtPaymentAmount.Parent, StdGrid)

            If grdGrid.CurrentRowIndex < 0 Then Exit Sub

            Dim iRow As Integer = grdGrid.CurrentRowIndex
            Dim decWTTaxAmount As Decimal = 0
            ' This runs on every TextChanged, that is on each keystroke, so partly typed input is
            ' converted as well.
            Dim decPaymentAmount As Decimal = gcmlFunction.GetValue(txtPaymentAmount.Text, True)
            Dim decTaxRate As Decimal = Val(grdGrid.Item(iRow, grdGrid.ColIndex("TaxRate")).ToString)

            decWTTaxAmount = decPaymentAmount * (decTaxRate * 0.01)

            grdGrid.Item(iRow, grdGrid.ColIndex("WTAmount")) = decWTTaxAmount
            grdGrid = Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Works the other way from the payment handler: from a typed withholding amount it derives the
    ''' payment as amount divided by rate percent, so 50 at a rate of 10 gives 50 / 0.1 = 500. A
    ''' zero rate cannot be divided by, so the payment becomes 0 and both the cell and the textbox
    ''' are set back to 0.
    ''' </summary>
    Private Sub WithholdingTaxAmount_Changed(sender As Object, e As EventArgs)
        Try
            Dim txtWTTax As TextBox = CType(sender, TextBox)
            Dim grdGrid As StdGrid = CType(txtWTTax.Parent, StdGrid)

            If grdGrid.CurrentRowIndex < 0 Then Exit Sub

            Dim iRow As Integer = grdGrid.CurrentRowIndex
            Dim decWTTaxAmount As Decimal = gcmlFunction.GetValue(txtWTTax.Text, True)
            Dim decPaymentAmount As Decimal = 0
            Dim decTaxRate As Decimal = Val(grdGrid.Item(iRow, grdGrid.ColIndex("TaxRate")).ToString)

            If decTaxRate * 0.01 = 0 Then
                decPaymentAmount = 0
            Else
                decPaymentAmount = decWTTaxAmount / (decTaxRate * 0.01)
            End If

            If decTaxRate = 0 Then
                grdGrid.Item(iRow, grdGrid.ColIndex("WTAmount")) = 0
                ' Setting the text raises TextChanged again. The rate is still zero, so that pass
                ' writes the same zero values.
                txtWTTax.Text = 0
            Else
                grdGrid.Item(iRow, grdGrid.ColIndex("WTAmount")) = decWTTaxAmount
            End If

            grdGrid.Item(iRow, grdGrid.ColIndex("PaymentAmount")) = decPaymentAmount
            grdGrid = Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Setup Table Style"

    ''' <summary>
    ''' Builds the grid's column layout once and wires the handlers that keep the amounts and tax
    ''' details in step. It returns False with no change when the grid already has a table style,
    ''' which also keeps handlers from being attached twice. The key columns ID, TaxID and InvoiceID
    ''' get width 0 and are read-only. Column names must match the DataView set by
    ''' LoadWithholdingTaxToGrid or GetInitialisedDataview.
    ''' </summary>
    Public Function SetTableStyle_WithholdingTax(ByVal grdGrid As StdGrid, ByVal ValueChangedHandler As EventHandler, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try

            Dim dgtsWT As DataGridTableStyle

            'If table style is present then exit code as the table style is already built 
            If grdGrid.TableStyles.Count > 0 Then Return False
            ' Both values are stored before any AddHandler below, so every handler finds the
            ' connection set.
            _grdGrid = grdGrid
            _typConnection = typConnection
            dgtsWT = New DataGridTableStyle

            With dgtsWT
                .MappingName = "Table"
                .RowHeadersVisible = False

                Dim txtID As New DataGridTextBoxColumn
                Dim txtTaxCode As New DataGridTextColumn
                Dim txtTaxDesc As New DataGridTextBoxColumn
                Dim txtTaxRate As New DataGridTextColumn
                Dim txtTaxID As New DataGridTextBoxColumn
                Dim txtWTAmount As New DataGridTextColumn
                Dim txtPaymentAmount As New DataGridTextColumn
                Dim txtInvoiceID As New DataGridTextBoxColumn

                gcmlFunction.SetGridCol(txtID, "ID", "", 0, HorizontalAlignment.Left, "", 1)
                txtID.ReadOnly = True
                gcmlFunction.SetGridCol(txtTaxCode, "TaxCode", "Tax Code", 100, HorizontalAlignment.Left, "", 1)
                ' TaxCode stays editable and is coloured as a browse field. It is how a tax gets
                ' chosen, through the keydown and value-changed lookups.
                txtTaxCode.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)
                gcmlFunction.SetGridCol(txtTaxDesc, "TaxDesc", "Tax Desc", 100, HorizontalAlignment.Left, "", 1)
                txtTaxDesc.ReadOnly = True
                gcmlFunction.SetGridCol(txtTaxRate, "TaxRate", "Tax Rate", 95, HorizontalAlignment.Right, "", 1)
                txtTaxRate.Format = typConnection.chlHandler.Language.Formats("DecimalTwo")
                ' The rate is read-only because it is written from the chosen tax record by
                ' SetTaxDetailToGrid.
                txtTaxRate.ReadOnly = True
                gcmlFunction.SetGridCol(txtTaxID, "TaxID", "", 0, HorizontalAlignment.Left, "", 1)
                txtTaxID.ReadOnly = True
                gcmlFunction.SetGridCol(txtWTAmount, "WTAmount", "WT Amount", 95, HorizontalAlignment.Right, "", 1)
                txtWTAmount.Format = typConnection.chlHandler.Language.Formats("Currency")
                gcmlFunction.SetGridCol(txtPaymentAmount, "PaymentAmount", "Payment Amount", 95, HorizontalAlignment.Right, "", 1)
                txtPaymentAmount.Format = typConnection.chlHandler.Language.Formats("Currency")
                gcmlFunction.SetGridCol(txtInvoiceID, "InvoiceID", "", 0, HorizontalAlignment.Left, "", 1)
                txtInvoiceID.ReadOnly = True

                AddHandler txtTaxCode.TextBox.KeyDown, AddressOf TaxCode_Keydown
                AddHandler txtTaxCode.ValueChanged, AddressOf TaxCode_ValueChanged
                ' These TextChanged handlers recalculate the paired amount as each character is
                ' typed, and the two compute in opposite directions.
                AddHandler txtWTAmount.TextBox.TextChanged, AddressOf Me.WithholdingTaxAmount_Changed
                AddHandler txtPaymentAmount.TextBox.TextChanged, AddressOf Me.WithholdingTaxPaymentAmount_Changed

                ' The caller's handler runs only on LostFocus, once an edit of either amount is
                ' finished, so it sees the values the TextChanged handlers have already written.
                AddHandler txtWTAmount.TextBox.LostFocus, ValueChangedHandler
                AddHandler txtPaymentAmount.TextBox.LostFocus, ValueChangedHandler

                With .GridColumnStyles
                    .Add(txtID)
                    .Add(txtTaxCode)
                    .Add(txtTaxDesc)
                    .Add(txtTaxRate)
                    .Add(txtTaxID)
                    .Add(txtWTAmount)
                    .Add(txtPaymentAmount)
                    .Add(txtInvoiceID)
                End With
            End With
            grdGrid.TableStyles.Add(dgtsWT)

            blnResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

#End Region

#Region "Tax Code Lookup"

    ''' <summary>
    ''' When the browse key is pressed in the tax-code cell, this opens the lookup over "WTAX"
    ''' parameters, seeded with the typed text. A chosen record's code replaces the text, with the
    ''' caret at its end, and becomes the column's LastValue. Otherwise LastValue is cleared. Either
    ''' way, the tax details are then written to the current row using whatever ID the lookup left.
    ''' </summary>
    Private Sub TaxCode_Keydown(ByVal txtTaxCode As TextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Dim grdGrid As StdGrid = CType(txtTaxCode.Parent, StdGrid)

            ' A read-only grid ignores the key, so no lookup can change its rows.
            If grdGrid.ReadOnly Then Exit Sub

            Dim atbSearch As New AdvancedTextBox.AdvancedTextBox
            Dim gtcText As DataGridTextColumn = CType(grdGrid.TableStyles(0).GridColumnStyles("TaxCode"), DataGridTextColumn)


            If clsCommonFunctions.IsBrowseKeyPressed(e, _typConnection) Then
                With atbSearch

                    .CentralHandler = _typConnection.chlHandler
                    .MenuName = ""
                    .ParamName = "WTAX"
                    .Code = ""

                    .Text = txtTaxCode.Text
                    .LookupCode(True)

                    If .ID > 0 Then
                        txtTaxCode.Text = atbSearch.Code
                        txtTaxCode.SelectionStart = txtTaxCode.Text.Length
                        gtcText.LastValue = .Code
                    Else
                        gtcText.LastValue = ""
                    End If

                    SetTaxDetailToGrid(.ID, grdGrid)
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the current row's tax code, description, rate and ID to empty text and zeros, so no
    ''' earlier rate survives a changed or invalid code.
    ''' </summary>
    Private Sub ClearTaxCodeInformationOnGrid(ByRef grdGrid As StdGrid, ByVal iRow As Integer)
        Try
            With grdGrid
                .Item(.CurrentRowIndex, .ColIndex("TaxCode")) = ""
                .Item(.CurrentRowIndex, .ColIndex("TaxDesc")) = ""
                .Item(.CurrentRowIndex, .ColIndex("TaxRate")) = 0
                .Item(.CurrentRowIndex, .ColIndex("TaxID")) = 0
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Checks a typed tax code when the column's value changes. The row is cleared first, so an
    ''' emptied code leaves the row with no tax. Otherwise an exact-match lookup runs: a hit
    ''' replaces the text with the stored code, and a miss clears the row again. In both cases
    ''' SetTaxDetailToGrid then writes whatever the lookup's ID yields.
    ''' </summary>
    Private Sub TaxCode_ValueChanged(sender As ICSGrid.DataGridTextColumn, e As EventArgs)
        Try
            ' The grid is reached through the column's table style and not through the textbox's
            ' Parent.
            Dim grdGrid As ICSGrid.StdGrid = CType(sender.DataGridTableStyle.DataGrid, ICSGrid.StdGrid)
            If grdGrid.ReadOnly Then Exit Sub

            Dim txtTaxCode As TextBox = CType(sender.TextBox, TextBox)

            Dim atbTaxCode As New AdvancedTextBox.AdvancedTextBox

            ClearTaxCodeInformationOnGrid(grdGrid, grdGrid.CurrentRowIndex)

            If txtTaxCode.Text.ToString.Trim = "" Then Exit Sub

            With atbTaxCode
                .CentralHandler = _typConnection.chlHandler
                .MenuName = ""
                .ParamName = "WTAX"
                .Text = txtTaxCode.Text.ToString
                .AlwaysExactMatch = True
                .LookupCode()

                If .ID > 0 Then
                    txtTaxCode.Text = atbTaxCode.Code
                    txtTaxCode.SelectionStart = txtTaxCode.Text.Length
                Else
                    ClearTaxCodeInformationOnGrid(grdGrid, grdGrid.CurrentRowIndex)
                End If

                SetTaxDetailToGrid(.ID, grdGrid)
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a "WTAX" record's ID, code, description and rate into the current row. NumField1 is
    ''' the percentage rate that both amount handlers multiply by 0.01 and AddRowToGrid divides by
    ''' 100.
    ''' </summary>
    Private Sub SetTaxDetailToGrid(ByVal lTaxID As Long, ByRef grdGrid As ICSGrid.StdGrid)
        Try
            With _typConnection.prmParameters.GetParamClass("WTAX", lTaxID)
                grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex("TaxID")) = .ID
                grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex("TaxCode")) = .Code
                grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex("TaxDesc")) = .Description
                grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex("TaxRate")) = .NumField1
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Grid Methods"

    ''' <summary>
    ''' Sets the grid's data source. When lRefID is below 1, meaning nothing is saved yet, it uses
    ''' an empty view that holds only the columns. Otherwise it loads the saved rows for that
    ''' reference and type. Returns True on success, and False when an exception is reported.
    ''' </summary>
    Public Shared Function LoadWithholdingTaxToGrid(ByRef grdGrid As StdGrid, ByVal lRefID As Long, eType As eWTReferenceType, ByVal typConnection As clsConnectionVars) As Boolean
        LoadWithholdingTaxToGrid = False

        Try
            If lRefID < 1 Then
                grdGrid.DataSource = GetInitialisedDataview(typConnection)
                Return True
            End If

            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition = " WHERE WT.RefID = " & lRefID & " AND WT.RefType = " & Val(eType)
            sSQL = GetSQL_FMS_WithholdingTax(typConnection, sCondition)
            grdGrid.DataSource = typConnection.dbcConnector.GetDataView(sSQL)
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds one row for a tax chosen through an exact-match lookup, and returns that row's computed
    ''' withholding amount. For a payment of 1000 and a rate of 2.5 the amount is RoundNumber(1000 *
    ''' 2.5 / 100) = 25. It returns 0 and adds nothing when the grid is read-only, no tax is found,
    ''' or the rounded amount is zero.
    ''' </summary>
    Public Shared Function AddRowToGrid(ByVal grdGrid As StdGrid, ByVal decPaymentAmount As Decimal, ByVal lInvoiceID As Long, typConnection As clsConnectionVars) As Decimal
        AddRowToGrid = 0

        Try
            If grdGrid.ReadOnly Then Exit Function

            Dim tcParam As cls_Param
            Dim atbTaxCode As New AdvancedTextBox.AdvancedTextBox

            With atbTaxCode
                .CentralHandler = typConnection.chlHandler
                .MenuName = ""
                .ParamName = "WTAX"
                .Text = ""
                .AlwaysExactMatch = True
                .LookupCode()

                If .ID > 0 Then
                    tcParam = typConnection.prmParameters.GetParamClass("WTAX", .ID)
                Else
                    Exit Function
                End If
            End With

            AddRowToGrid = gcmlFunction.RoundNumber(decPaymentAmount * tcParam.NumField1 / 100, True)

            If AddRowToGrid = 0 Then Exit Function

            ' AddNew is late-bound on the data source, which must be a DataView such as the ones
            ' LoadWithholdingTaxToGrid sets. EndEdit commits the new row into that view.
            Dim drwView As DataRowView = CType(grdGrid.DataSource.AddNew, DataRowView)

            drwView("TaxID") = tcParam.ID
            drwView("TaxCode") = tcParam.Code
            drwView("TaxDesc") = tcParam.Description
            drwView("TaxRate") = tcParam.NumField1
            drwView("WTAmount") = AddRowToGrid
            drwView("PaymentAmount") = decPaymentAmount
            drwView("InvoiceID") = lInvoiceID

            drwView.EndEdit()
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the grid's current row after the user confirms the "clsWithholdingTax_1" message,
    ''' whose default button is No. Returns True only when a row was deleted. A read-only grid, no
    ''' data source, no current row or a No answer all return False.
    ''' </summary>
    Public Shared Function DeleteRowFromGrid(ByVal grdGrid As StdGrid, typConnection As clsConnectionVars) As Boolean
        DeleteRowFromGrid = False

        Try
            If grdGrid.ReadOnly Then Exit Function
            If grdGrid.DataSource Is Nothing Then Exit Function
            If grdGrid.CurrentRowIndex < 0 Then Exit Function

            If typConnection.chlHandler.MLMsg_Handler("clsWithholdingTax_1", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then Exit Function

            With grdGrid
                ' Delete on a DataRowView removes the row from the view's current rows, so
                ' GetWithholdingTax no longer reads it back.
                CType(.DataSource, DataView)(.CurrentRowIndex).Delete()
            End With

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes the first row whose InvoiceID equals lInvoiceID, without asking the user. Only one
    ''' match is removed, because the loop exits right after the delete and so never walks a view
    ''' whose count has just shrunk. No match still returns True. Only a read-only grid, a missing
    ''' view or an exception returns False.
    ''' </summary>
    Public Shared Function DeleteRowFromGrid(ByVal grdGrid As StdGrid, ByVal lInvoiceID As Long, typConnection As clsConnectionVars) As Boolean
        DeleteRowFromGrid = False

        Try
            If grdGrid.ReadOnly Then Exit Function
            Dim dtvData As DataView = CType(grdGrid.DataSource, DataView)

            If IsNothing(dtvData) Then Exit Function

            For iLoop As Integer = 0 To dtvData.Count - 1
                If Val(dtvData(iLoop).Item("InvoiceID").ToString) = lInvoiceID Then
                    CType(grdGrid.DataSource, DataView)(iLoop).Delete()
                    DeleteRowFromGrid = True
                    Exit Function
                End If
            Next

            'If Invoice ID is not in the list that you pass, exit function and return true 
            DeleteRowFromGrid = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
