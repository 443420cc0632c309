' Shared helpers that run a batch of SQL in one database transaction, detect deadlocks, and decide
' whether to resubmit. Other helpers test key presses and switch form controls between editable
' and read-only. A caller runs CompleteTransaction and, when it fails, passes a retry counter to
' ShouldRetryDeadlock. That method reads the exception the connector stored during the failed
' attempt, so it must be called before anything else clears it. Read-only switching starts at a
' form or control and recurses through every child, marking locked editors with a light yellow
' background. Errors go to typConnection.chlHandler.Err_Handler instead of being rethrown, so each
' method returns its default on failure.
Imports System.Diagnostics
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.Utils.Gesture
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports System.IO.Path
Imports CommonLibrary
Imports DevExpress.Pdf.Interop
Imports DevExpress.Pdf
Imports Newtonsoft.Json
Imports DevExpress.XtraPrinting
Imports System.Drawing.Printing
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraGrid.Columns
Imports DateAndTimeFunctions
Imports DevExpress.XtraLayout.Helpers
Imports DevExpress.XtraReports.UI
Imports DevExpress.Charts.Native
Imports System.Reflection


Partial Public Class clsCommonFunctions


#Region " Database Procedures "

    ''' <summary>
    ''' Returns True only when begin, execute and commit all succeed. If BeginTransaction returns
    ''' False, the result is False with no rollback and no error report. A failed execute or commit
    ''' is rolled back, and the connector keeps its error for ShouldRetryDeadlock to inspect.
    ''' </summary>
    Public Shared Function CompleteTransaction(ByVal typConnection As clsConnectionVars, ByVal sSQL_Queries As String) As Boolean
        CompleteTransaction = False
        Try
            With typConnection.dbcConnector
                'Begin transaction
                If .BeginTransaction() Then
                    'Execute Transaction
                    CompleteTransaction = .ExecTransaction(sSQL_Queries)

                    ' Commit is attempted only after the batch executed. A commit that returns
                    ' False falls through to the rollback below, like a failed execute.
                    If CompleteTransaction Then
                        CompleteTransaction = .CommitTransaction()
                    End If
                    ' Handles both an execute failure and a commit failure, since either leaves
                    ' CompleteTransaction False.
                    If Not CompleteTransaction Then
                        .RollbackTransaction()
                        'Put the error handling for the procedure when it fires.
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, .GetErrorException(), vbCritical)
                    End If
                End If
            End With
        Catch exError As Exception
            ' The handler runs before the rollback, and the result stays False from the first
            ' assignment.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
            typConnection.dbcConnector.RollbackTransaction()
        End Try
    End Function

    ''' <summary>
    ''' Recognises only an OleDbException, and returns False for Nothing or any other exception
    ''' type. If the check itself throws, the handler runs and the function returns the Boolean
    ''' default of False.
    ''' </summary>
    Public Shared Function IsDeadlock(ByVal exException As Exception, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            If exException Is Nothing Then
                IsDeadlock = False
                Return IsDeadlock
            End If

            If TypeOf exException Is OleDb.OleDbException Then
                Dim oleDbError As OleDb.OleDbException = DirectCast(exException, OleDb.OleDbException)
                ' Only the first error in the collection is examined. AndAlso keeps Item(0) from
                ' being read on an empty collection.
                If oleDbError.Errors.Count > 0 AndAlso oleDbError.Errors.Item(0).NativeError = 1205 Then
                    IsDeadlock = True
                    Return IsDeadlock
                End If
            End If
            IsDeadlock = False
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the caller should resubmit the transaction, after logging the attempt and
    ''' sleeping 0 to 999 ms. Non-deadlock errors return False and leave the connector's stored
    ''' error in place; only the deadlock path clears it. With NUM_RETRIES set to 3, calls with
    ''' iRetryNumber 0, 1 or 2 return True and a call with 3 returns False.
    ''' </summary>
    Public Shared Function ShouldRetryDeadlock(ByVal dbcConnector As DBConnector.iDatabaseInterface, ByVal iRetryNumber As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'Return if the transaction didnt complete due to a deadlock.
            If IsDeadlock(dbcConnector.GetErrorException, typConnection) Then
                'Get the method name which raised the error.
                Dim sourceFrame As New StackFrame(1, False)
                Dim strErrMsg As String = ""
                Dim strErrTitle As String = ""
                Dim strMethodName As String = ""
                ' Frame 1 is the method that called ShouldRetryDeadlock, so the message and log
                ' name the code that ran the transaction, written as Type.Method.
                strMethodName = sourceFrame.GetMethod.DeclaringType.Name & "." & sourceFrame.GetMethod.Name
                ' The cast succeeds because IsDeadlock returns True only for an OleDbException.
                ' Keeping this reference preserves the exception's Data after the connector's copy
                ' is cleared below.
                Dim oleDbError As OleDb.OleDbException = DirectCast(dbcConnector.GetErrorException, OleDb.OleDbException)

                'Get the number of transaction retries allowed before failing during Deadlock.
                Dim iMaxRetries As Integer = Val(typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", ManageParameters.SearchParam_SortByTypes.Code, "NUM_RETRIES").Value)
                ' Val yields 0 for a missing or non-numeric preference, so at least one retry is
                ' always allowed. With 1, a first call with iRetryNumber 0 retries and a call with
                ' 1 gives up.
                If iMaxRetries = 0 Then iMaxRetries = 1

                'Clear the exception so that the next transaction retry is not dealing with the same error.
                dbcConnector.ClearErrorException()

                ' The connector error has already been cleared on both the give-up and the retry
                ' path, so a final failure does not leave a stale deadlock behind.
                If iRetryNumber >= iMaxRetries Then
                    'Inform the user that max retries was reached.
                    typConnection.chlHandler.MLMsg_Handler("MaxRetriesReached", vbExclamation, strMethodName)

                    'If maximum number of retries was reached, put log entry and report to the user.
                    strErrMsg = "Deadlock encountered in " & strMethodName & " – maximum number of retries reached, transaction was not successful."
                    ' The SQL text is appended only when the exception carries a "SQL_Statement"
                    ' entry in its Data.
                    If oleDbError.Data.Contains("SQL_Statement") Then
                        strErrMsg = strErrMsg & vbCrLf & vbCrLf & "SQL statement was: " & oleDbError.Data.Item("SQL_Statement")
                    End If
                    typConnection.chlHandler.LogError(strMethodName, strErrMsg)
                    Return False
                End If

                'Log entry to show that deadlock occurred on this transaction attempt.
                strErrMsg = "Resubmit transaction due to deadlock in " & strMethodName & "– if no subsequent error is logged, "
                strErrMsg = strErrMsg & " then it can be assumed the resubmitted transaction was successful."
                If oleDbError.Data.Contains("SQL_Statement") Then
                    strErrMsg = strErrMsg & vbCrLf & vbCrLf & "SQL statement was: " & oleDbError.Data.Item("SQL_Statement")
                End If
                typConnection.chlHandler.LogError(strMethodName, strErrMsg)

                'To reduce chance of all transactions in this clash of deadlocks being re-submitted at the same time, sleep here for between 0 and 1000 ms.
                'When the thread wakes, one will be able to proceed to the database again, causing others to fail for longer and consequently reduce the number which will be continued
                'while others are sleeping.
                System.Threading.Thread.Sleep(GetRandom(0, 1000))
                ' The sleep has finished by this point, so the caller can resubmit immediately.
                Return True
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
        ' Reached when the stored error is not a deadlock or when an exception was handled above.
        Return False
    End Function


    'Generates a new random int number.
    Public Shared Function GetRandom(ByVal iMin As Integer, ByVal iMax As Integer) As Integer
        ' A Static local is created once and shared by all calls. Repeated calls therefore
        ' continue one random sequence instead of creating a new, clock-seeded generator each
        ' time.
        Static rd As New Random
        ' The upper bound is exclusive, so GetRandom(0, 1000) returns 0 to 999.
        Return rd.Next(iMin, iMax)
    End Function

#End Region

#Region " Form Control Functions "

    ''' <summary>
    ''' Delegates the test to the global gcmlFunction instance, and returns False if that call
    ''' throws.
    ''' </summary>
    Public Shared Function IsBrowseKeyPressed(ByVal e As KeyEventArgs, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'If Browse key is pressed - call the appropriate form.
            Return Mod_GlobalVariables.gcmlFunction.IsBrowseKeyPressed(e)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Keys.Enter and Keys.Return have the same value, so only the Enter key returns True.
    ''' </summary>
    Public Shared Function IsDataEntered(ByVal e As KeyEventArgs, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Select Case e.KeyCode
                Case Keys.Enter, Keys.Return
                    Return True
                Case Else
                    Return False
            End Select
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only the form's top-level controls are visited here; ChangeReadOnlyObject recurses into
    ''' their children. Each control catches its own errors, so one failing control does not stop
    ''' the loop.
    ''' </summary>
    Public Shared Sub ChangeReadonlyForm(ByVal frmForm As System.Windows.Forms.Form, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try

            For Each objControl As Control In frmForm.Controls
                ChangeReadOnlyObject(objControl, bMakeReadonly, typConnection)
            Next
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    Public Shared Sub ChangeReadOnlyObject(ByVal cControl As System.Windows.Forms.Control, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            ' Matching is on the runtime type's short name, not on inheritance or namespace. A
            ' subclass with a different name falls to Case Else and only has TabStop changed.
            Select Case cControl.GetType.Name
                ' AdvancedTextBox is handled as a plain TextBox here, so its browse button is left
                ' alone, unlike in ChangeReadonlyAdvTextbox.
                Case "TextBox", "AdvancedTextBox", "StdTextBox"
                    ChangeReadonlyTextbox(DirectCast(cControl, TextBox), bMakeReadonly, typConnection)
                Case "DataGrid", "StdGrid", "DBGrid"
                    ChangeReadonlyGrid(DirectCast(cControl, DataGrid), bMakeReadonly, typConnection)
                Case "Button"
                    Select Case cControl.Name
                        ' btnClear and btnExit keep their state, so a read-only form can still be
                        ' cleared or closed.
                        Case "btnClear", "btnExit"
                        Case Else
                            cControl.Enabled = Not bMakeReadonly
                    End Select
                ' AutoCheck False stops clicks from changing the checked state, while the control
                ' keeps its normal, non-greyed look.
                Case "CheckBox", "StdCheckBox"
                    Dim ckCheckbox As CheckBox = DirectCast(cControl, CheckBox)
                    ckCheckbox.AutoCheck = Not bMakeReadonly
                    ckCheckbox.TabStop = Not bMakeReadonly
                ' CheckedListBox has no ReadOnly property, so it is disabled as well as
                ' recoloured.
                Case "CheckedListBox"
                    Dim chkList As CheckedListBox = DirectCast(cControl, CheckedListBox)
                    If bMakeReadonly Then
                        chkList.BackColor = Color.LightYellow
                    Else
                        chkList.BackColor = SystemColors.Window
                    End If
                    chkList.Enabled = Not bMakeReadonly
                Case "RadioButton", "StdRadioButton"
                    Dim ckCheckbox As RadioButton = DirectCast(cControl, RadioButton)
                    ckCheckbox.AutoCheck = Not bMakeReadonly
                    ckCheckbox.TabStop = Not bMakeReadonly
                Case "NumericUpDown"
                    With DirectCast(cControl, NumericUpDown)
                        .ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = Color.LightYellow
                        Else
                            .BackColor = SystemColors.Window
                        End If
                    End With
                ' Uses the XtraDBGrid overload, which locks each grid view rather than the
                ' control.
                Case "XtraDBGrid"
                    ChangeReadonlyGrid(DirectCast(cControl, ICSGrid.XtraDBGrid), bMakeReadonly, typConnection)
                Case "DateEdit"
                    With DirectCast(cControl, DateEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = Color.LightYellow
                        Else
                            .BackColor = SystemColors.Window
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case "TimeEdit"
                    With DirectCast(cControl, TimeEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = Color.LightYellow
                        Else
                            .BackColor = SystemColors.Window
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case "TextEdit"
                    With DirectCast(cControl, TextEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = Color.LightYellow
                        Else
                            .BackColor = SystemColors.Window
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                ' CheckEdit only gets its editor ReadOnly flag; colour and TabStop are left
                ' unchanged.
                Case "CheckEdit"
                    DirectCast(cControl, CheckEdit).Properties.ReadOnly = bMakeReadonly
                Case "ComboBoxEdit"
                    With DirectCast(cControl, ComboBoxEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = Color.LightYellow
                        Else
                            .BackColor = SystemColors.Window
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                ' Unlocking forces Enabled True, but locking never disables the grid, so it can
                ' still be scrolled and selected.
                Case "DataGridView"
                    With DirectCast(cControl, DataGridView)
                        If bMakeReadonly Then
                            .BackgroundColor = Color.LightYellow
                            .ReadOnly = True
                            .AllowUserToAddRows = False
                        Else
                            .BackgroundColor = SystemColors.Window
                            .ReadOnly = False
                            .AllowUserToAddRows = True
                            .Enabled = True
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case "ListBox"
                    With DirectCast(cControl, ListBox)
                        If bMakeReadonly Then
                            .BackColor = Color.LightYellow
                        Else
                            .BackColor = SystemColors.Window
                        End If
                        .Enabled = Not bMakeReadonly
                    End With
                Case "TreeView"
                    With DirectCast(cControl, TreeView)
                        If bMakeReadonly Then
                            .BackColor = Color.LightYellow
                        Else
                            .BackColor = SystemColors.Window
                        End If
                        .Enabled = Not bMakeReadonly
                    End With
                ' Unlike the Button case, no SimpleButton is exempt by name.
                Case "SimpleButton"
                    DirectCast(cControl, SimpleButton).Enabled = Not bMakeReadonly
                ' Every other type, including a WinForms ComboBox, stays editable and only loses
                ' its tab stop.
                Case Else
                    cControl.TabStop = Not bMakeReadonly
            End Select
            'Recurse the controls on this form.
            For Each objControlChild As Control In cControl.Controls
                ' Runs after the control's own case for every type, so panels and group boxes pass
                ' the setting to their descendants. If the case above throws, the catch is outside
                ' this loop and the children are skipped.
                ChangeReadOnlyObject(objControlChild, bMakeReadonly, typConnection)
            Next
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Locks the whole grid through its ReadOnly flag and drops it from tab order.
    ''' </summary>
    Public Shared Sub ChangeReadonlyGrid(ByVal grdGrid As DataGrid, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            Dim objNewBackColor As Color
            If bMakeReadonly Then
                objNewBackColor = Color.LightYellow
            Else
                objNewBackColor = SystemColors.Window
            End If
            grdGrid.ReadOnly = bMakeReadonly
            grdGrid.BackgroundColor = objNewBackColor
            grdGrid.TabStop = Not bMakeReadonly

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Each view in ViewCollection is cast to GridView and given the OptionsBehavior.ReadOnly flag.
    ''' A view of another kind throws, and the handler is called with the remaining views unchanged.
    ''' </summary>
    Public Shared Sub ChangeReadonlyGrid(ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            Dim iViewCtr As Integer
            With grdGrid
                For iViewCtr = 0 To .ViewCollection.Count - 1
                    CType(.ViewCollection(iViewCtr), DevExpress.XtraGrid.Views.Grid.GridView).OptionsBehavior.ReadOnly = bMakeReadonly
                Next
            End With
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
        Exit Sub
    End Sub


    ''' <summary>
    ''' Does nothing when the view has no column of that name. Locking always sets ReadOnly but
    ''' clears AllowEdit only for date and time editors. Unlocking sets AllowEdit True for every
    ''' column, even one that had AllowEdit off before it was locked.
    ''' </summary>
    Public Shared Sub ChangeReadOnlyColumn(ByVal gdvView As ICSGrid.XtraDBGridView, ByVal sColumnName As String, ByVal bMakeReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            If gdvView.Columns(sColumnName) IsNot Nothing Then
                Dim typColumnTemp As DevExpress.XtraGrid.Columns.GridColumn = gdvView.Columns(sColumnName)
                If bMakeReadOnly Then
                    'Date and Time columns will not allow sorting/filtering (menu) when locked
                    If typColumnTemp.ColumnEdit IsNot Nothing Then
                        If TypeOf typColumnTemp.ColumnEdit Is DevExpress.XtraEditors.Repository.RepositoryItemDateEdit OrElse TypeOf typColumnTemp.ColumnEdit Is DevExpress.XtraEditors.Repository.RepositoryItemTimeEdit Then
                            gdvView.Columns(sColumnName).OptionsColumn.AllowEdit = False
                        End If
                    End If
                    gdvView.Columns(sColumnName).OptionsColumn.ReadOnly = True
                Else
                    gdvView.Columns(sColumnName).OptionsColumn.AllowEdit = True
                    gdvView.Columns(sColumnName).OptionsColumn.ReadOnly = False
                End If
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the read-only flag, tab stop and background colour together, so a locked textbox is
    ''' skipped by Tab and shown in light yellow.
    ''' </summary>
    Public Shared Sub ChangeReadonlyTextbox(ByVal txtText As TextBox, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            Dim objNewBackColor As Color
            If bMakeReadonly Then
                objNewBackColor = Color.LightYellow
            Else
                objNewBackColor = SystemColors.Window
            End If
            txtText.ReadOnly = bMakeReadonly
            txtText.TabStop = Not bMakeReadonly
            txtText.BackColor = objNewBackColor
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the browse button when one exists, so a locked field cannot be filled through it
    ''' either.
    ''' </summary>
    Public Shared Sub ChangeReadonlyAdvTextbox(ByVal txtText As AdvancedTextBox.AdvancedTextBox, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            If txtText.BrowseButton IsNot Nothing Then
                txtText.BrowseButton.Enabled = Not bMakeReadonly
            End If
            ChangeReadonlyTextbox(txtText, bMakeReadonly, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Routes through ChangeReadOnlyObject, where ComboBoxEdit gets ReadOnly, colour and tab-stop
    ''' handling.
    ''' </summary>
    Public Shared Sub ChangeReadonlyComboBox(ByVal cmbCombo As DevExpress.XtraEditors.ComboBoxEdit, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            ChangeReadOnlyObject(cmbCombo, bMakeReadonly, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' A WinForms ComboBox reaches Case Else in ChangeReadOnlyObject, so only its TabStop changes.
    ''' </summary>
    Public Shared Sub ChangeReadonlyComboBox(ByVal cmbCombo As System.Windows.Forms.ComboBox, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            ChangeReadOnlyObject(cmbCombo, bMakeReadonly, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps the combo for a textbox placed over it: the textbox takes the combo's top, left and
    ''' width, but not its height. The textbox is always made read-only regardless of bMakeReadonly,
    ''' because it is only shown in the locked state.
    ''' </summary>
    Public Shared Sub ChangeReadonlyComboBox(ByVal cmbCombo As System.Windows.Forms.ComboBox, ByVal txtTextbox As TextBox, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            'Readonly is cleared on combos and on textboxes, so set textbox position to that of combo and toogle visiblity.
            txtTextbox.Top = cmbCombo.Top
            txtTextbox.Left = cmbCombo.Left
            txtTextbox.Width = cmbCombo.Width
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            cmbCombo.Visible = Not bMakeReadonly
            txtTextbox.Visible = bMakeReadonly
            ' Text is copied only when the combo is hidden and has text. An empty combo leaves
            ' whatever text the textbox already held.
            If cmbCombo.Visible = False And cmbCombo.Text <> "" Then txtTextbox.Text = cmbCombo.Text
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Routes through ChangeReadOnlyObject's DateEdit case for read-only, colour and tab-stop
    ''' handling.
    ''' </summary>
    Public Shared Sub ChangeReadonlyDateEdit(ByVal dedDateControl As DevExpress.XtraEditors.DateEdit, ByVal bMakeReadonly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            ChangeReadOnlyObject(dedDateControl, bMakeReadonly, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
    End Sub

#End Region

End Class
