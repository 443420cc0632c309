' Shows a prompt asking whether to apply cost updates to standard products and customer products
' affected by a list of record IDs, and gathers the choices into a cost-update details object. On
' load it builds two empty product views. It then starts a background thread that asks the
' affected-products object to fill both views, and the progress bar advances on each
' ProcessedRecord event. When the search ends, UnlockUpdates runs on the UI thread to enable the
' controls and rewrite the checkbox labels with product counts. ConnectionObject,
' RecordsToProcess, DocumentType and IsMakeProduct must be set before the form loads, because Load
' and the worker read them. The Abort flag on the affected-products object is shared by the
' buttons, form closing and the worker.
Imports System.Threading


Public Class frmCostUpdatePrompt

#Region "Class member variables"

    'used to do the processing in the background
    Private _thrProcessDataThread As Thread

    ''' <summary>
    ''' Declared WithEvents so its ProcessedRecord event drives the progress bar. The Abort, Cancel,
    ''' Save and form-closing paths set its Abort flag, and the worker resets the flag to False at
    ''' the start of each run.
    ''' </summary>
    Private WithEvents _typGetAffectedProducts As New clsUpdateProductCosts
    ''' <summary>
    ''' The underlying Table holds every affected product, while the view is filtered to Selected =
    ''' 1. So Table.Rows.Count is the total and Count is the number chosen.
    ''' </summary>
    Private _dtvStdUpdateProducts As DataView
    Private _dtvCustUpdateProducts As DataView
    Private _eDocumentType As eUpdateDocumentType
    Private _lstRecords As New List(Of Long)
    Private _bIsMakeProduct As Boolean
    Private _typCostUpdate As New cls_UpdateProductCost
    Private _ttpInfo As New ToolTip

    ''' <summary>
    ''' True from the moment a search starts until UnlockUpdates runs. btnSave_Click reads it to
    ''' decide whether to ask the user about an unfinished search.
    ''' </summary>
    Private _bGettingList As Boolean

    'for ML labels
    Private _sStdCostUpdate As String
    ''' <summary>
    ''' The checkbox captions as designed, captured on load. Each label rebuild passes these to
    ''' DoReplacements rather than the current text, so counts are inserted into the original
    ''' caption every time.
    ''' </summary>
    Private _sCustCostUpdate As String

#End Region

#Region "Private variables"

    'Handlers
    Private _typConnection As clsConnectionVars
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor

#End Region


    ''' <summary>
    ''' Must be assigned before the form loads. It copies the handler, connector, parameters and
    ''' language processor that every error handler and label rebuild below relies on.
    ''' </summary>
    Public WriteOnly Property ConnectionObject() As clsConnectionVars
        Set(ByVal typValue As clsConnectionVars)
            _typConnection = typValue
            ' Set Pop-up values
            _chlHandler = typValue.chlHandler
            _dbcConnector = typValue.dbcConnector
            _prmParam = typValue.prmParameters
            ' Prepare Language Processor
            _mlpProcessor = typValue.mlpProcessor
        End Set
    End Property


#Region "Public properties"

    Public Property RecordsToProcess As List(Of Long)
        Get
            Return _lstRecords
        End Get
        Set(ByVal value As List(Of Long))
            _lstRecords = value
        End Set
    End Property

    Public Property DocumentType As eUpdateDocumentType
        Get
            Return _eDocumentType
        End Get
        Set(ByVal value As eUpdateDocumentType)
            _eDocumentType = value
        End Set
    End Property

    ''' <summary>
    ''' The getter strips the time part, so callers get midnight of the chosen day.
    ''' </summary>
    Public Property CostDate As Date
        Get
            Return dtpCostDate.Value.Date
        End Get
        Set(ByVal value As Date)
            dtpCostDate.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only by btnSave_Click, so it holds the user's choices only after an OK result.
    ''' </summary>
    Public ReadOnly Property CostUpdateDetails As cls_UpdateProductCost
        Get
            Return _typCostUpdate
        End Get
    End Property

    Public Property IsMakeProduct As Boolean
        Get
            Return _bIsMakeProduct
        End Get
        Set(ByVal value As Boolean)
            _bIsMakeProduct = value
        End Set
    End Property
#End Region

    Private Sub frmCostUpdatePrompt_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Check customer product costs permission, get label
            If Not _chlHandler.SecurityObject.Permission("mnufmlcustcostupdate_entry") Then
                chkUpdateCustCosts.Visible = False
                lblCustInfo.Visible = False
                btnChooseCustomer.Visible = False
            End If
            ' Both views must exist before UpdateCheckboxLabels and the worker thread run, since
            ' both read the views' tables and counts.
            _dtvCustUpdateProducts = InitialiseDataView()
            _dtvStdUpdateProducts = InitialiseDataView()

            'get check box labels and update with defaults
            _sStdCostUpdate = chkUpdateStdCosts.Text
            _sCustCostUpdate = chkUpdateCustCosts.Text
            ' The captions are saved first because this call overwrites the checkbox text. With
            ' empty views, both counts passed here are zero.
            UpdateCheckboxLabels(_typConnection)

            'now process the records passed in to get the affected products
            prgProgress.Maximum = _lstRecords.Count

            ' The progress maximum equals the number of records, so each ProcessedRecord event
            ' moves the bar one step. For example, 40 records give 40 steps.
            ProcessAffectedProducts()

            'description for the checkboxes (more info)
            _ttpInfo.InitialDelay = 100
            ' Tooltips appear after 100 ms and stay up for 100 seconds.
            _ttpInfo.AutoPopDelay = 100000
            _ttpInfo.ReshowDelay = 1
            _ttpInfo.SetToolTip(lblStdInfo, _chlHandler.GetMLMessage("ProductCostUpdateInfo"))
            _ttpInfo.SetToolTip(lblCustInfo, _chlHandler.GetMLMessage("CustomerProdCostUpdateInfo"))
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Setting Abort lets a running search wind down. GetAffectedProducts checks IsHandleCreated
    ''' and IsDisposed before calling back, so it does not invoke into a closed form.
    ''' </summary>
    Private Sub frmCostUpdatePrompt_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            'set the abort flag if it is currently working
            _typGetAffectedProducts.Abort = True
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by Load and the restart button. It puts the screen into its busy state and starts a
    ''' new worker thread without waiting for it.
    ''' </summary>
    Private Sub ProcessAffectedProducts()
        Try
            'first set up some controls on the screen then start retrieving the data 
            prgProgress.Value = 0
            prgProgress.Visible = True
            lblCheckInProgress.Visible = True
            btnAbort.Enabled = True
            btnAbort.Visible = True
            btnRestartCheck.Visible = False

            _bGettingList = True

            'now start retrieving records - in the background 
            _thrProcessDataThread = New Thread(AddressOf GetAffectedProducts)
            ' The connection given as the thread's start argument arrives as typConnection in
            ' GetAffectedProducts.
            _thrProcessDataThread.Start(_typConnection)
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region "Retrieve Affected Products"

    ''' <summary>
    ''' Runs on the worker thread and fills the two views in place. It then applies the Selected = 1
    ''' filters and, if the form still exists, hands control back to the UI thread.
    ''' </summary>
    Private Sub GetAffectedProducts(ByVal typConnection As clsConnectionVars)

        Try
            ' Cleared first so that a restart after an abort searches again instead of stopping at
            ' once.
            _typGetAffectedProducts.Abort = False

            'will return std prods and cust products (which includes std prods too)
            _typGetAffectedProducts.GetAffectedProducts(_lstRecords, _eDocumentType, _dtvStdUpdateProducts, _dtvCustUpdateProducts, _bIsMakeProduct, _typConnection)

            'finished search - set filters to display products to update
            _dtvStdUpdateProducts.RowFilter = "Selected = 1"
            _dtvCustUpdateProducts.RowFilter = "Selected = 1"

            'finished getting products, update screen accordingly (call thread-safe method)
            If Me.IsHandleCreated And Me.IsDisposed = False Then
                ' Invoke blocks the worker until UnlockUpdates has finished on the UI thread. If
                ' the form has been closed, the call is skipped and the filled views are simply
                ' left unused.
                Dim d As New UnlockUpdatesDelegate(AddressOf UnlockUpdates)
                Invoke(d, typConnection)
            End If
        Catch typException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Delegate Sub UnlockUpdatesDelegate(ByVal typConnection As clsConnectionVars)

    ''' <summary>
    ''' Controls are unlocked only when the standard view has selected rows. In that case AutoCheck
    ''' is enabled, the standard box is ticked by default, the customer box is left as it is, and
    ''' both choose buttons are enabled. For example, 10 affected standard rows with 7 selected pass
    ''' 10 and 7 to DoReplacements. Ticking the box here fires CheckedChanged, which does nothing
    ''' because Count is already above zero.
    ''' </summary>
    Private Sub UnlockUpdates(ByVal typConnection As clsConnectionVars)

        Try
            If Not _dtvStdUpdateProducts Is Nothing Then
                If _dtvStdUpdateProducts.Count > 0 Then
                    chkUpdateCustCosts.AutoCheck = True
                    chkUpdateStdCosts.AutoCheck = True


                    'set default values
                    chkUpdateStdCosts.Checked = True


                    'add in ML totals of products
                    chkUpdateStdCosts.Text = clsCommonFunctions.DoReplacements(_sStdCostUpdate, typConnection, _dtvStdUpdateProducts.Table.Rows.Count, _dtvStdUpdateProducts.Count)
                    chkUpdateCustCosts.Text = clsCommonFunctions.DoReplacements(_sCustCostUpdate, typConnection, _dtvCustUpdateProducts.Table.Rows.Count, _dtvCustUpdateProducts.Count)
                    btnChooseCustomer.Enabled = True
                    btnChooseStd.Enabled = True
                End If
            End If

            'finished getting products
            prgProgress.Visible = False
            lblCheckInProgress.Visible = False
            btnAbort.Visible = False
            _bGettingList = False

            'check if finished or aborted
            If _typGetAffectedProducts.Abort Then
                'check if restart button should be visible
                btnRestartCheck.Location = btnAbort.Location
                btnRestartCheck.Visible = True
            End If

            ' Rebuilds both labels whether or not products were found, so the counts shown match
            ' the current views.
            UpdateCheckboxLabels(typConnection)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Progress events can arrive from the worker thread. BeginInvoke queues the increment on the
    ''' UI thread without blocking the worker, while a call already on the UI thread increments
    ''' directly.
    ''' </summary>
    Private Sub _typGetAffectedProducts_ProcessedRecord(sender As Object, e As EventArgs) Handles _typGetAffectedProducts.ProcessedRecord
        Try
            If prgProgress.InvokeRequired Then
                If Me.IsHandleCreated And Me.IsDisposed = False Then
                    BeginInvoke(New MethodInvoker(Sub() prgProgress.Increment(1)))
                End If
            Else
                prgProgress.Increment(1)
            End If
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Button methods"

    Private Sub btnChooseStd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChooseStd.Click
        Try

            SelectProducts(_dtvStdUpdateProducts, chkUpdateStdCosts, _sStdCostUpdate, _typConnection)

        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnChooseCustomer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChooseCustomer.Click
        Try
            SelectProducts(_dtvCustUpdateProducts, chkUpdateCustCosts, _sCustCostUpdate, _typConnection)
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The view is passed ByRef, so the caller's field is replaced by whatever view the selection
    ''' form hands back. Cancel leaves the field unchanged. Afterwards the filter is reapplied and
    ''' the checkbox follows the selection. For example, deselecting every product gives Count 0 and
    ''' unticks the box.
    ''' </summary>
    Private Sub SelectProducts(ByRef dtvUpdateProducts As DataView, ByVal chkUpdate As CheckBox, ByVal sOrigText As String, ByVal typConnection As clsConnectionVars)
        'display the dialog to choose products
        Try
            Dim frmUpdateProducts As frmCostUpdatePromptProd = typConnection.chlHandler.ApplicationObject.GetForm("mnucostupdateprodselection")
            frmUpdateProducts.ConnectionObject = typConnection
            frmUpdateProducts.UpdateProducts = dtvUpdateProducts 'set this so that any changes made are kept
            If frmUpdateProducts.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                'user cancelled - exit
                Exit Sub
            End If

            'set the return data view after any changes have been made to the filter/selected items
            dtvUpdateProducts = frmUpdateProducts.UpdateProducts

            'set the selected products back to 1 for the filter
            dtvUpdateProducts.RowFilter = "Selected = 1"

            If dtvUpdateProducts.Count = 0 Then
                chkUpdate.Checked = False
            Else
                chkUpdate.Checked = True
            End If
            UpdateCheckboxLabels(typConnection)


        Catch typException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Disabling the button stops a second press. Once the worker returns, UnlockUpdates hides this
    ''' button and shows the restart button.
    ''' </summary>
    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        Try
            'abort the checking of products
            _typGetAffectedProducts.Abort = True

            btnAbort.Enabled = False

        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnRestartCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestartCheck.Click
        Try
            ProcessAffectedProducts()
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' DialogResult is set before Close so the caller sees Cancel. Abort is also set so that a
    ''' search still running stops.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            _typGetAffectedProducts.Abort = True
            Me.Close()
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' If a search is still running, No returns the user to the form. Yes unticks both boxes and
    ''' aborts, so no update is requested from a partial list. Then the date, both flags and both
    ''' views are copied into CostUpdateDetails before the form closes with OK.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            If _bGettingList Then
                'ask if they want to wait to get list
                If _chlHandler.MLMsg_Handler("frmCostUpdatePrompt_1", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then

                    'exit here, continue editing
                    Exit Sub
                Else
                    'abort out of this and continue
                    chkUpdateStdCosts.Checked = False
                    chkUpdateCustCosts.Checked = False
                    _typGetAffectedProducts.Abort = True
                End If
            End If

            'save details and close form
            _typCostUpdate.CostDate = dtpCostDate.Value.Date

            _typCostUpdate.UpdateStdProducts = chkUpdateStdCosts.Checked
            _typCostUpdate.StdProducts = _dtvStdUpdateProducts
            _typCostUpdate.UpdateCustProducts = chkUpdateCustCosts.Checked
            _typCostUpdate.CustProducts = _dtvCustUpdateProducts

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Builds an empty table with the columns the search and the selection form work with. The
    ''' integer Selected column is what the row filters test. If building fails, the error is
    ''' reported and Nothing is returned.
    ''' </summary>
    Private Function InitialiseDataView() As DataView

        Dim dtvReturn As DataView = Nothing
        Dim dstAffectedProducts As DataSet
        Dim dtbAffectedProducts As DataTable

        Try
            dstAffectedProducts = New DataSet
            dtbAffectedProducts = New DataTable("Table")
            dtbAffectedProducts.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtbAffectedProducts.Columns.Add(New DataColumn("CustomerID", GetType(Long)))
            dtbAffectedProducts.Columns.Add(New DataColumn("CustomerCode", GetType(String)))
            dtbAffectedProducts.Columns.Add(New DataColumn("CustomerDesc", GetType(String)))
            dtbAffectedProducts.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtbAffectedProducts.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtbAffectedProducts.Columns.Add(New DataColumn("RawMaterial", GetType(Integer)))
            dtbAffectedProducts.Columns.Add(New DataColumn("Selected", GetType(Integer)))
            dstAffectedProducts.Tables.Add(dtbAffectedProducts)
            gcmlFunction.SetDefault(dstAffectedProducts, "")
            dtvReturn = New DataView(dtbAffectedProducts)
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
        Return dtvReturn
    End Function

    ''' <summary>
    ''' This handler also fires on programmatic ticks. When a box is ticked while its view shows no
    ''' selected rows, every row in the table is marked selected. For example, a table of 5 rows
    ''' with none selected shows all 5 after the tick. An empty table stays empty.
    ''' </summary>
    Private Sub chkUpdateCosts_CheckedChanged(sender As Object, e As EventArgs) Handles chkUpdateStdCosts.CheckedChanged, chkUpdateCustCosts.CheckedChanged
        'if chkUpdate is checked and there are no records, need to add all from datatable into data view
        Try
            Dim dtvUpdateProducts As DataView

            If sender Is chkUpdateCustCosts Then
                dtvUpdateProducts = _dtvCustUpdateProducts
            Else
                dtvUpdateProducts = _dtvStdUpdateProducts
            End If

            If CType(sender, AdvancedTextBox.StdCheckBox).Checked AndAlso dtvUpdateProducts.Count = 0 Then
                'set checks 
                dtvUpdateProducts.RowFilter = ""
                For ii As Integer = 0 To dtvUpdateProducts.Count - 1
                    dtvUpdateProducts.Item(ii)("Selected") = DBConnector.YesNoType.Yes
                Next
                ' Commits the edits so the rows carry no pending changes when the filter is
                ' reapplied.
                dtvUpdateProducts.Table.AcceptChanges()
                dtvUpdateProducts.RowFilter = "Selected = " & DBConnector.YesNoType.Yes

                UpdateCheckboxLabels(_typConnection)
            End If
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' For each box, passes the total rows in the table and the rows visible under the current
    ''' filter, taking the original caption as the template.
    ''' </summary>
    Private Sub UpdateCheckboxLabels(typConnection As clsConnectionVars)
        Try
            chkUpdateStdCosts.Text = clsCommonFunctions.DoReplacements(_sStdCostUpdate, typConnection, _dtvStdUpdateProducts.Table.Rows.Count, _dtvStdUpdateProducts.Count)
            chkUpdateCustCosts.Text = clsCommonFunctions.DoReplacements(_sCustCostUpdate, typConnection, _dtvCustUpdateProducts.Table.Rows.Count, _dtvCustUpdateProducts.Count)
        Catch typException As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typException, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
