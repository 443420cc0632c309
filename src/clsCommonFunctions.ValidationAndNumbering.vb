' Shared helpers that forms call to do four jobs: swap date editors for read-only text boxes,
' check grid columns, validate text, numeric and range input, and build SQL that yields the next
' sequential code. Validators report a failure through chlHandler.MLMsg_Handler, passing a message
' key and the field's label. They then move focus with SetControlFocus, which first selects any
' tab pages that enclose the control. Numbering is driven by an AUTO_NUMBER Param row:
' GenerateNumber reads its table, field, prefix, suffix, length and starting number, may rewrite
' the starting number, records the shared _sMinNumber floor and passes everything to
' GetSQL_GenerateNumber, which returns SQL text rather than a number. GenerateNumber_InAdvance
' runs that SQL and reads _sMinNumber straight after its own GenerateNumber call. Every method
' catches exceptions and reports them through Err_Handler, and the SQL builders then return an
' EXEC LogCriticalError statement instead.
Imports ICS_Enums

Imports AdvancedTextBox
Imports AdvancedSearch
Imports ICSGrid
Imports CommonLibrary
Imports System.Data.SqlClient
Imports ManageParameters

#Region " Common functions "

Partial Public Class clsCommonFunctions


    ''' <summary>
    ''' Swaps a DateTimePicker for a read-only TextBox laid over the same spot, or back again, so a
    ''' date can be shown without being editable. The TextBox takes the picker's Top, Left, Width
    ''' and TabIndex, so layout and tab order stay the same whichever of the two is visible.
    ''' </summary>
    Public Shared Sub ChangeReadonlyDatePicker(ByVal dtpDate As DateTimePicker, _
                                               ByVal txtTextbox As TextBox, _
                                               ByVal bMakeReadonly As Boolean, _
                                               ByVal typConnection As clsConnectionVars)
        Try
            ' Asking for read-only always locks the text box first, even when one of the early
            ' exits below is then taken.
            If bMakeReadonly And txtTextbox.ReadOnly = False Then
                ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            End If

            ' Nothing is moved when IsControlVisible reports the picker hidden while read-only is
            ' requested, or, in the next check, reports the text box hidden while editable is
            ' requested.
            If IsControlVisible(dtpDate, typConnection) = False And bMakeReadonly = True Then
                Exit Sub
            End If

            If IsControlVisible(txtTextbox, typConnection) = False And bMakeReadonly = False Then
                Exit Sub
            End If

            txtTextbox.Top = dtpDate.Top
            txtTextbox.Left = dtpDate.Left
            txtTextbox.Width = dtpDate.Width
            ' The text box is made read-only on both paths, so only its visibility shows which
            ' control is in use.
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)

            ' Exactly one of the two controls is visible afterwards: bMakeReadonly True shows the
            ' text box and False shows the picker.
            dtpDate.Visible = Not (bMakeReadonly)
            txtTextbox.Visible = bMakeReadonly

            txtTextbox.TabIndex = dtpDate.TabIndex

            ' The picker's Tag is the format passed to FormatDate; with no Tag the text box keeps
            ' whatever text it already had.
            If Not dtpDate.Tag Is Nothing Then

                ' The text depends on the checkbox: shown and ticked gives the formatted date,
                ' shown and unticked gives an empty box, and no checkbox (the next If) always
                ' gives the formatted date. The text is refreshed even when the picker is being
                ' made visible again.
                If dtpDate.ShowCheckBox = True And dtpDate.Checked = True Then
                    txtTextbox.Text = typConnection.mlpProcessor.FormatDate(dtpDate.Value, dtpDate.Tag)

                ElseIf dtpDate.ShowCheckBox = True Then
                    'CR 11097 07/05/2014
                    txtTextbox.Text = ""

                End If

                If dtpDate.ShowCheckBox = False Then
                    txtTextbox.Text = typConnection.mlpProcessor.FormatDate(dtpDate.Value, dtpDate.Tag)

                End If

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Same swap as ChangeReadonlyDatePicker for a DevExpress DateEdit, with the same early exits,
    ''' read-only locking and TabIndex copy.
    ''' </summary>
    Public Shared Sub ChangeReadonlyDateEdit(ByVal dedtDate As DevExpress.XtraEditors.DateEdit, _
                                               ByVal txtTextbox As TextBox, _
                                               ByVal bMakeReadonly As Boolean, _
                                               ByVal typConnection As clsConnectionVars)
        Try
            If bMakeReadonly And txtTextbox.ReadOnly = False Then
                ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            End If

            If IsControlVisible(dedtDate, typConnection) = False And bMakeReadonly = True Then
                Exit Sub
            End If

            If IsControlVisible(txtTextbox, typConnection) = False And bMakeReadonly = False Then
                Exit Sub
            End If

            txtTextbox.Top = dedtDate.Top
            txtTextbox.Left = dedtDate.Left
            txtTextbox.Width = dedtDate.Width
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)

            dedtDate.Visible = Not (bMakeReadonly)
            txtTextbox.Visible = bMakeReadonly

            txtTextbox.TabIndex = dedtDate.TabIndex

            ' A DateEdit has no checkbox state to test here, so whenever Tag is set the text box
            ' gets DateTime formatted with Tag.
            If Not dedtDate.Tag Is Nothing Then
                txtTextbox.Text = typConnection.mlpProcessor.FormatDate(dedtDate.DateTime, dedtDate.Tag)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the named column exists and either AllowEdit is off or ReadOnly is on. A
    ''' missing column, an editable column, or an exception (after it is reported) all give False.
    ''' </summary>
    Public Shared Function IsColumnReadonly(ByVal gdvView As DevExpress.XtraGrid.Views.Grid.GridView, _
                                         ByVal sFieldName As String, _
                                         ByVal typConnection As clsConnectionVars) As Boolean
        Try
            If gdvView.Columns(sFieldName) Is Nothing Then
                Return False
            End If

            If gdvView.Columns(sFieldName).OptionsColumn.AllowEdit = False Then
                Return True
            End If

            If gdvView.Columns(sFieldName).ReadOnly Then
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False
    End Function


    ''' <summary>
    ''' Validates an AdvancedTextBox by the rule in iTestType. EnforceEmpty rejects blank text and
    ''' EnforceExact rejects text that IsExactMatch does not accept. EnforceEmptyAndExact applies
    ''' both in that order, so blank text reports the empty message rather than the invalid one.
    ''' bSuppressMessage silences only the message; focus still moves to the control on failure.
    ''' </summary>
    Public Shared Function ValidateAdvText(ByRef txtValidText As AdvancedTextBox.AdvancedTextBox, _
                                           ByVal sLblText As String, _
                                           ByVal iTestType As eValAdvText, _
                                           ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal bSuppressMessage As Boolean = False) As Boolean
        Try
            If iTestType = eValAdvText.EnforceEmpty Or iTestType = eValAdvText.EnforceEmptyAndExact Then
                ' Because of Trim, text made only of spaces counts as blank, so "   " fails the
                ' same way as "".
                If txtValidText.Text.Trim = "" Then
                    If Not bSuppressMessage Then
                        typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, sLblText)

                    End If
                    SetControlFocus(txtValidText, typConnection)
                    Return False
                End If
            End If

            If iTestType = eValAdvText.EnforceExact Or iTestType = eValAdvText.EnforceEmptyAndExact Then
                If Not txtValidText.IsExactMatch() Then
                    If Not bSuppressMessage Then
                        typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, sLblText)

                    End If
                    SetControlFocus(txtValidText, typConnection)
                    Return False
                End If
            End If


            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks any Control's Text against eValStdText rules. EnforceEmpty and EnforceEmptyAndExact
    ''' both only test for blank text here, and no exact-match check is made. Every other test type
    ''' except EnforceNotEmpty returns True.
    ''' </summary>
    Public Shared Function ValidatePostcodeLookup(ByVal txtValidCtl As Control, _
                                           ByVal sLblText As String, _
                                           ByVal iTestType As eValStdText, _
                                           ByVal typConnection As clsConnectionVars) As Boolean
        Try
            If iTestType = eValStdText.EnforceEmpty Or iTestType = eValStdText.EnforceEmptyAndExact Then
                If txtValidCtl.Text.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", _
                                                           MsgBoxStyle.Exclamation, _
                                                           sLblText)
                    SetControlFocus(txtValidCtl, typConnection)
                    Return False
                End If
            End If

            ' EnforceNotEmpty is the reverse test: it fails when any non-blank text is present and
            ' reports stdNotEmptyInvalid.
            If iTestType = eValStdText.EnforceNotEmpty Then
                If txtValidCtl.Text.Trim <> "" Then
                    typConnection.chlHandler.MLMsg_Handler("stdNotEmptyInvalid", _
                                                           MsgBoxStyle.Exclamation, _
                                                           sLblText)
                    SetControlFocus(txtValidCtl, typConnection)
                    Return False
                End If
            End If
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' TextBox version of the same checks, except that only EnforceEmpty and EnforceNotEmpty are
    ''' tested. Any other test type, EnforceEmptyAndExact included, returns True without looking at
    ''' the text.
    ''' </summary>
    Public Shared Function ValidateStdText(ByVal txtValidText As TextBox, _
                                           ByVal sLblText As String, _
                                           ByVal iTestType As eValStdText, _
                                           ByVal typConnection As clsConnectionVars) As Boolean
        Try
            If iTestType = eValStdText.EnforceEmpty Then
                If txtValidText.Text.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", _
                                                           MsgBoxStyle.Exclamation, _
                                                           sLblText)
                    SetControlFocus(txtValidText, typConnection)
                    Return False
                End If
            End If

            If iTestType = eValStdText.EnforceNotEmpty Then
                If txtValidText.Text.Trim <> "" Then
                    typConnection.chlHandler.MLMsg_Handler("stdNotEmptyInvalid", _
                                                           MsgBoxStyle.Exclamation, _
                                                           sLblText)
                    SetControlFocus(txtValidText, typConnection)
                    Return False
                End If
            End If
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks a TextBox for a number, and the order of tests matters. An optional field that is
    ''' empty passes at once. After that, empty, non-numeric and (when required) zero each report a
    ''' message, move focus and return False. For example, a required "0.00" fails as empty, "abc"
    ''' fails as not numeric, and an optional "" passes.
    ''' </summary>
    Public Shared Function ValidateNumeric(ByVal txtValidText As TextBox, _
                                            ByVal slblText As String, _
                                            ByVal bIsRequired As Boolean, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' These empty tests are not trimmed, so "  " is not treated as empty and goes on to
            ' the numeric test.
            If bIsRequired = False And txtValidText.Text = "" Then
                Return True
            End If

            'Check if empty.
            If txtValidText.Text = "" Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", _
                                                       MsgBoxStyle.Exclamation, _
                                                       slblText)
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            'Check if numeric - only numbers.
            If IsNumeric(txtValidText.Text) = False Then
                typConnection.chlHandler.MLMsg_Handler("stdNotNumeric", _
                                                       MsgBoxStyle.Exclamation, _
                                                       slblText)
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            'Check if a required value is zero.
            If bIsRequired AndAlso CType(gcmlFunction.GetValue(txtValidText.Text, -1), Double) = 0 Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", _
                                                       MsgBoxStyle.Exclamation, _
                                                       slblText)
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Compares the two values with VB string ordering, not as numbers. Equal values pass, and a
    ''' range "9" to "10" is rejected because '9' sorts after '1'. Only a message is shown; no focus
    ''' moves, as no control is passed in.
    ''' </summary>
    Public Shared Function ValidateStringRange(ByVal sRangeStart As String, _
                                               ByVal sRangeEnd As String, _
                                               ByVal sFromLblText As String, _
                                               ByVal sToLblText As String, _
                                               ByVal typConnection As clsConnectionVars) As Boolean

        Try
            If sRangeStart > sRangeEnd Then
                typConnection.chlHandler.MLMsg_Handler("stdInvalidRange", _
                                                       MsgBoxStyle.Exclamation, _
                                                       sFromLblText, _
                                                       sToLblText)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same rule for dates: a start equal to the end is allowed, and only a start later than the
    ''' end fails with stdInvalidRange naming both labels.
    ''' </summary>
    Public Shared Function ValidateDateRange(ByVal dteStart As Date, _
                                           ByVal dteEnd As Date, _
                                           ByVal sFromLblText As String, _
                                           ByVal sToLblText As String, _
                                           ByVal typConnection As clsConnectionVars) As Boolean

        Try
            If dteStart > dteEnd Then
                typConnection.chlHandler.MLMsg_Handler("stdInvalidRange", _
                                                       MsgBoxStyle.Exclamation, _
                                                       sFromLblText, _
                                                       sToLblText)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Moves focus to a control even when it sits on an unselected tab page. It walks up the
    ''' control's parents to the Form and selects each enclosing tab page on the way.
    ''' </summary>
    Public Shared Sub SetControlFocus(ByVal ctlControl As Control, ByVal typConnection As clsConnectionVars)
        Try
            Dim tpgSelected As New TabPage()

            ' Check, if control is in other control (GroupBox, TabPage)
            ' Find all containers in which control is embedded.
            Dim LoopControl = ctlControl.Parent

            ' Walking upward, a TabPage is always met before the TabControl that owns it, so
            ' tpgSelected holds the right page when that TabControl is reached, and nested tab
            ' controls are each switched in turn. If the chain ends without reaching a Form,
            ' Parent is read on Nothing; the exception goes to Err_Handler and Focus is not
            ' called.
            Do While Not TypeOf LoopControl Is Form

                If TypeOf LoopControl Is TabPage Then
                    tpgSelected = LoopControl
                End If

                If TypeOf LoopControl Is TabControl Then
                    CType(LoopControl, TabControl).SelectedTab = tpgSelected
                End If

                LoopControl = LoopControl.Parent
            Loop

            ctlControl.Focus()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Tries to resolve a Listing search without showing it: an exact search first, then a looser
    ''' one, picking the only row when exactly one comes back. bAlwaysBrowse True skips both
    ''' attempts. For example, if the exact search finds 3 rows and the loose one also finds more
    ''' than one, nothing is picked and the dialog opens.
    ''' </summary>
    Public Shared Sub IsExactMatch(ByVal bAlwaysBrowse As Boolean, _
                                   ByVal frm As Listing, _
                                   ByVal typConnection As clsConnectionVars)
        Try
            If Not bAlwaysBrowse Then

                frm.ExactMatch = True
                frm.ListData()

                ' Exactly one row is needed to pick automatically; zero rows also falls through to
                ' the looser search.
                If frm.dgListing.Rows_Count = 1 Then
                    'about to extract ID from the listing and close the form
                    frm.dgListing.Select(0)
                    frm.SelectRow()
                Else
                    'bring up the listing form as more than one record matches the given criteria
                    frm.ExactMatch = False
                    frm.ListData()

                    If frm.dgListing.Rows_Count = 1 Then
                        'about to extract ID from the listing and close the form
                        frm.dgListing.Select(0)
                        frm.SelectRow()
                    End If

                End If

            End If

            ' Makes sure the list is filled before the form can be shown, which matters when
            ' bAlwaysBrowse skipped the searches above.
            If Not frm.HasListed Then
                frm.ListData()
            End If

            'bring up the listing form as more than one record matches the given criteria
            If frm.ID < 1 Then
                ' The dialog opens only while frm.ID is still below 1 after the steps above.
                frm.ShowDialog()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Generates a new Number. 
    ''' </summary>
    ''' <param name="sAutoNumber">the unique parameter code, that identifies a set of and prefix,suffix, lenght etc</param>
    ''' <param name="typConnection"></param>
    ''' <param name="sOridePrefix">Overides the Defined Prefix</param>
    ''' <param name="sOrideSuffix">Overides the defined Suffix</param>
    ''' <param name="bLockRecord">True/False indicates if to start a transaction or dummy update to ensure that it's in use in a TRANSACTION by another process </param>
    ''' <param name="sSQL_ExtraCondition">Additional SQL Where clause eg.. AND UserType=1 ;(Try to use ParenType to Separate Records before trying to add extra segregation eg. SalesLedgers & PurchaseLedgers </param>
    ''' <param name="iOrideStartingNo"></param>
    ''' <param name="bUseCheckDigit">Enabled Caller to Override the Check Digit Calculation Parammeter in AutoNumber</param>
    ''' <returns>Algorithm returns a sql statement to be excuted. This works provided you pass this to a stored procedure, and already in a transaction,  if not then use the GenerateNumber Method</returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateNumber(ByVal typConnection As clsConnectionVars, _
                              ByVal sAutoNumber As String, _
                              Optional ByVal sOridePrefix As String = "", _
                              Optional ByVal sOrideSuffix As String = "", _
                              Optional ByVal bLockRecord As Boolean = False, _
                              Optional ByVal sSQL_ExtraCondition As String = "", _
                              Optional ByVal iOrideStartingNo As Integer = 0, _
                              Optional ByVal bUseCheckDigit As Boolean = False) As String
        ' prmAutoNumber is the AUTO_NUMBER Param row for sAutoNumber, and its fields feed the SQL
        ' builder by position: TextField1 is the table, TextField2 the field, TextField3 the
        ' prefix, TextField4 the suffix, NumField1 the digit count and NumField2 the starting
        ' number.
        Dim prmAutoNumber As ManageParameters.cls_Param
        Dim iMinNumberLen As Integer = 0

        GenerateNumber = ""

        Try

            Dim sPrefix As String = ""
            Dim sSuffix As String = ""

            Dim sSQL As String = ""

            Dim dbConnector As DBConnector.iDatabaseInterface
            Dim chlHandler As CentralHandlerLibrary.Handler
            dbConnector = typConnection.dbcConnector
            chlHandler = typConnection.chlHandler

            ' Gets the number settings
            prmAutoNumber = clsParamVar.GetClass(typConnection, "AUTO_NUMBER", ManageParameters.ReturnTypes.Code, sAutoNumber, False)

            iMinNumberLen = prmAutoNumber.NumField1

            ' With bLockRecord, the Param row is updated to its own value through ExecTransaction,
            ' so the row is written inside the connector's transaction before the code is worked
            ' out.
            If bLockRecord Then
                sSQL = "UPDATE Param SET NumField1 = NumField1 WHERE ID = " & CStr(prmAutoNumber.ID)
                dbConnector.ExecTransaction(sSQL)
            End If

            ' A non-empty override wins, for prefix and suffix alike; passing "" keeps the value
            ' stored on the Param row.
            If sOridePrefix.Length > 0 Then
                sPrefix = sOridePrefix
            Else
                sPrefix = prmAutoNumber.TextField3
            End If

            ' A positive iOrideStartingNo reloads the Param row and writes the new start to
            ' NumField2 when it differs, so it persists for later calls. The in-memory copy is set
            ' too, so the SQL below starts from it.
            If iOrideStartingNo > 0 Then
                prmAutoNumber = clsParam.GetParam(prmAutoNumber.ID, prmAutoNumber.Param, chlHandler)
                If Not prmAutoNumber.NumField2 = iOrideStartingNo Then
                    prmAutoNumber.NumField2 = iOrideStartingNo

                    sSQL = "UPDATE Param SET NumField2 = " & CStr(iOrideStartingNo) & _
                           " WHERE ID = " & CStr(prmAutoNumber.ID)
                    dbConnector.ExecSQL(sSQL)
                    prmAutoNumber.NumField2 = iOrideStartingNo
                End If
            End If


            If sOrideSuffix.Length > 0 Then
                sSuffix = sOrideSuffix
            Else
                sSuffix = prmAutoNumber.TextField4
            End If

            ' Find the next number
            ' 5 June 2009 issue 11008
            _sMinNumber = "0000000000000000" & iOrideStartingNo.ToString
            ' Builds the lowest acceptable code in the shared _sMinNumber, which
            ' GenerateNumber_InAdvance reads later. The starting number is left-padded with zeros
            ' and cut to the last NumField1 characters. Example: length 4, start 25, prefix "INV":
            ' 16 zeros plus "25" is 18 characters, the last 4 are "0025", giving "INV0025". A
            ' length of 0 leaves only prefix and suffix.
            While (_sMinNumber.Length < iMinNumberLen)

                ' Padding is needed only when NumField1 is longer than 16 zeros plus the start's
                ' digits. For example, length 20 with start 25 adds two zeros, so Substring has
                ' enough characters.
                _sMinNumber = "0" & _sMinNumber
            End While
            _sMinNumber = _sMinNumber.Substring(_sMinNumber.Length - iMinNumberLen, iMinNumberLen)
            _sMinNumber = sPrefix & _sMinNumber & sSuffix

            ' This only builds the SQL; nothing is run here. NumField2 is the start used when no
            ' existing code matches, and bUseCheckDigit is passed on exactly as the caller gave
            ' it.
            GenerateNumber = GetSQL_GenerateNumber(prmAutoNumber.NumField2, _
                                                    prmAutoNumber.TextField1, _
                                                    prmAutoNumber.TextField2, _
                                                    typConnection, _
                                                    prmAutoNumber.NumField1, _
                                                    sPrefix, _
                                                    sSuffix, _
                                                    sSQL_ExtraCondition, _
                                                    bUseCheckDigit)

        Catch ex As Exception
            ' On failure the caller still gets runnable SQL: an EXEC of LogCriticalError naming
            ' this method, in place of the number query.
            GenerateNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' Allows for multiple parameter options when calling this function from our code. Extra Parameters can be named by name to set them individually and mix and match actual values and parameter names.
    ''' </summary>
    ''' <param name="sAutoNumber">the unique parameter code, that identifies a set of and prefix,suffix, lenght etc</param>
    ''' <param name="typConnection"></param>
    ''' <param name="sOridePrefix">Overides the Defined Prefix</param>
    ''' <param name="sOrideSuffix">Overides the defined Suffix</param>
    ''' <param name="bLockRecord">True/False indicates if to start a transaction or dummy update to ensure that it's in use in a TRANSACTION by another process </param>
    ''' <param name="sSQL_ExtraCondition">Additional SQL Where clause eg.. AND UserType=1 ;(Try to use ParenType to Separate Records before trying to add extra segregation eg. SalesLedgers & PurchaseLedgers </param>
    ''' <param name="iOrideStartingNo"></param>
    ''' <param name="bUseCheckDigit">Enabled Caller to Override the Check Digit Calculation Parammeter in AutoNumber</param>
    ''' <returns>This Executes the command Directly. It gets the Param and applies it, The call to the Actual function just returns the SQL Statement for the SQL Script to be run, usefull if you are already processing this in a Large SQL Statement Transaction</returns>
    ''' <remarks>June-2009 IssueID 11008- enables us to have a minimum length of 4 and prefix of 0 e.g. accounting ref for headers</remarks>

    Public Shared Function GenerateNumber(ByVal sAutoNumber As String, _
                        ByVal typConnection As clsConnectionVars, _
                        Optional ByVal sOridePrefix As String = "", _
                        Optional ByVal sOrideSuffix As String = "", _
                        Optional ByVal bLockRecord As Boolean = False, _
                        Optional ByVal sSQL_ExtraCondition As String = "", _
                        Optional ByVal iOrideStartingNo As Integer = 0, _
                        Optional ByVal bUseCheckDigit As Boolean = False) As String
        ' Overload with the first two arguments swapped. It delegates to the first GenerateNumber
        ' and, like it, returns SQL text without executing it.
        GenerateNumber = ""

        Try

            GenerateNumber = GenerateNumber(typConnection, _
                                            sAutoNumber, _
                                            sOridePrefix, _
                                            sOrideSuffix, _
                                            bLockRecord, _
                                            sSQL_ExtraCondition, _
                                            iOrideStartingNo, _
                                            bUseCheckDigit)


        Catch ex As Exception
            GenerateNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    'Returns the next number in order to reserve the next value, if you do not lock the record being used then this is not reserved and potentially there is a risk
    'that this number is also given to another user this should only be used under to safe circumstances were the code is already handling the bLock record method eg in Transactions
    'or using another technique to reserving numbers.
    Public Shared Function GenerateNumber_InAdvance(ByVal sAutoNumber As String, _
                        ByVal typConnection As clsConnectionVars, _
                        Optional ByVal sOridePrefix As String = "", _
                        Optional ByVal sOrideSuffix As String = "", _
                        Optional ByVal bLockRecord As Boolean = False, _
                        Optional ByVal sSQL_ExtraCondition As String = "", _
                        Optional ByVal iOrideStartingNo As Integer = 0) As String
        ' Runs the numbering SQL at once and returns the code itself. With no starting number
        ' given, it uses the stored NumField2 plus one. Because GenerateNumber writes a positive
        ' start back to NumField2, each such call raises the stored start by one. Example:
        ' NumField2 41 gives start 42; with length 4 and prefix "INV", an empty table yields
        ' "INV0042".
        Dim sNumber As String = ""

        Dim sMysqlGen As String = ""

        Try
            If iOrideStartingNo = 0 Then
                ' The Param row is found by Param = AUTO_NUMBER and Code = sAutoNumber, with both
                ' values passed through Str2SQL.
                iOrideStartingNo = clsParam.GetParam(" WHERE Param = " & typConnection.dbcConnector.Str2SQL("AUTO_NUMBER") & " AND Code = " & typConnection.dbcConnector.Str2SQL(sAutoNumber), typConnection.chlHandler).NumField2 + 1
            End If

            ' Check digits are always off here, whatever the Param row holds. This call also sets
            ' _sMinNumber, which the comparison below relies on, so no other GenerateNumber call
            ' may run in between.
            sNumber = GenerateNumber(typConnection, sAutoNumber, sOridePrefix, sOrideSuffix, bLockRecord, sSQL_ExtraCondition, iOrideStartingNo, False)

            Dim dsValue As DataSet
            dsValue = typConnection.dbcConnector.GetDataSet(sNumber)

            ' An error and an empty result both return ""; only a returned row gives a code.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsValue)
                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return ""
                Case DBConnector.TrueFalseErrorType.True
                    Return ""
                Case DBConnector.TrueFalseErrorType.False
                    sMysqlGen = dsValue.Tables(0).Rows(0).Item(0)

                    ' Keeps the result at or above the floor in _sMinNumber, compared as strings.
                    ' Example: a table max of "INV0010" makes the SQL return "INV0011", which
                    ' sorts below "INV0042", so "INV0042" is returned.
                    If sMysqlGen < _sMinNumber Then
                        sMysqlGen = _sMinNumber
                    End If

                    Return sMysqlGen
                Case Else
                    Exit Select
            End Select

        Catch ex As Exception
            sNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Reached after an exception or an unmatched case, returning sMysqlGen as it stands.
        Return sMysqlGen

    End Function

    ''' <summary>
    ''' This returns us the Suggested next Number for a Given Search
    ''' IMPORTANT:CAUTION Make a note on the Calling Function of what params are needed to give you consistent repeatable results
    ''' </summary>
    ''' <param name="lStartingNo"></param>
    ''' <param name="sTableName"></param>
    ''' <param name="sFieldName"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="iNumberLength">How many digits do you want, this is multiple of 10 e.g good for sequences</param>
    ''' <param name="sPrefix">A value to put in front of the numeric value</param>
    ''' <param name="sSuffix">A value to appened to the numeric value typical a letter for serial numbers</param>
    ''' <param name="sSQL_ExtraCondition">EXTRA SQL Condition variable used to throw in custom values for example UserType - Make sure the code using this explains this</param>
    ''' <returns>SQL Statment to run</returns>
    ''' <remarks></remarks>

    Public Shared Function GetSQL_GenerateNumber(ByVal lStartingNo As Long, _
                                                 ByVal sTableName As String, _
                                                 ByVal sFieldName As String, _
                                                 ByVal typConnection As clsConnectionVars, _
                                                 Optional ByVal iNumberLength As Integer = 8, _
                                                 Optional ByVal sPrefix As String = "", _
                                                 Optional ByVal sSuffix As String = "", _
                                                 Optional ByVal sSQL_ExtraCondition As String = "", _
                                                 Optional ByVal bUseCheckDigit As Boolean = False) As String


        ' Returns a single SELECT that finds the largest matching code in the table and adds one,
        ' keeping prefix, zero padding and suffix. Example: prefix "INV", 4 digits and a max of
        ' "INV0041" give "INV0042". With no matching rows, lStartingNo is used, so a start of 1
        ' gives "INV0001".
        GetSQL_GenerateNumber = ""

        Try
            Dim sQuickNum As String = ""
            Dim sLikeNum As String = ""

            ' sLikeNum becomes the LIKE pattern of a valid code, with one [0-9] per digit, and
            ' sQuickNum the zero string used for padding. Example: prefix "INV" and length 4 give
            ' "INV[0-9][0-9][0-9][0-9]" and "0000". Only codes of exactly this shape count, and
            ' because they share one width, MAX on text orders them numerically.
            sLikeNum = sPrefix

            ' Build sLikeNum for testing the number uniqueness

            For i As Integer = 1 To iNumberLength

                sQuickNum &= "0"
                sLikeNum &= "[0-9]"
            Next

            'This adds the Check Digit to the list of Unique Number Characters to be used by the LIKE operator below so that is considered in the seqence
            If bUseCheckDigit Then
                ' The check digit adds one more character of any kind (LIKE's _), so codes that
                ' carry it still match. SUBSTRING below reads only the digits before it.
                sLikeNum &= "_"
            End If

            sLikeNum &= sSuffix

            GetSQL_GenerateNumber &= " SELECT " & vbNewLine
            GetSQL_GenerateNumber &= "   " & typConnection.dbcConnector.Str2SQL(sPrefix) & vbNewLine
            GetSQL_GenerateNumber &= "   + RIGHT ( " & typConnection.dbcConnector.Str2SQL(sQuickNum)
            GetSQL_GenerateNumber &= "   + CAST (" & vbNewLine
            GetSQL_GenerateNumber &= "         CAST (" & vbNewLine
            ' When no row matches, MAX gives NULL and lStartingNo - 1 is used, so after adding one
            ' the first code is lStartingNo itself.
            GetSQL_GenerateNumber &= "             CASE WHEN [MaxNo] IS NULL THEN " & vbNewLine
            GetSQL_GenerateNumber &= "                 " & lStartingNo - 1 & vbNewLine
            GetSQL_GenerateNumber &= "             ELSE " & vbNewLine
            GetSQL_GenerateNumber &= "                 [MaxNo] " & vbNewLine
            GetSQL_GenerateNumber &= "             END " & vbNewLine
            GetSQL_GenerateNumber &= "         AS BIGINT"
            GetSQL_GenerateNumber &= "         ) + 1 " & vbNewLine
            ' The number is cast to text one character wider than the digit count, prefixed with
            ' sQuickNum and cut back with RIGHT to the digit count, which gives the zero padding.
            ' Past the top value the leading digit is lost: with 4 digits, 9999 + 1 = 10000 comes
            ' out as "0000".
            GetSQL_GenerateNumber &= "     AS VARCHAR(" & CStr(sQuickNum.Length + 1) & ") "
            GetSQL_GenerateNumber &= "   ) , " & sQuickNum.Length & " ) + " & typConnection.dbcConnector.Str2SQL(sSuffix) & vbNewLine
            GetSQL_GenerateNumber &= " FROM " & vbNewLine
            GetSQL_GenerateNumber &= "    ( " & vbNewLine
            ' SUBSTRING starts just after the prefix and takes the digit count, dropping prefix,
            ' check digit and suffix before the cast to BIGINT.
            GetSQL_GenerateNumber &= "       SELECT SUBSTRING([MaxNo]," & CStr(sPrefix.Length + 1) & "," & sQuickNum.Length & ") AS [MaxNo] " & vbNewLine
            GetSQL_GenerateNumber &= "     FROM "
            GetSQL_GenerateNumber &= "     ( " & vbNewLine
            GetSQL_GenerateNumber &= "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " & vbNewLine
            GetSQL_GenerateNumber &= "         FROM   [" & sTableName & "] " & vbNewLine
            GetSQL_GenerateNumber &= "         WHERE  [" & sFieldName & "] LIKE " & typConnection.dbcConnector.Str2SQL(sLikeNum) & vbNewLine
            ' sSQL_ExtraCondition is added as raw text after the LIKE test, so a non-empty value
            ' has to continue the WHERE clause, for example by starting with AND.
            GetSQL_GenerateNumber &= "                 " & sSQL_ExtraCondition & vbNewLine
            GetSQL_GenerateNumber &= "     ) [TempTable]" & vbNewLine
            GetSQL_GenerateNumber &= "    ) AS MainTable " & vbNewLine

        Catch ex As Exception
            GetSQL_GenerateNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds SQL that returns one plus the largest value in a numeric column, as NextNumber: a max
    ''' of 41 gives 42, and no rows (a NULL max) gives 1. Unlike GetSQL_GenerateNumber, it applies
    ''' no prefix, padding or pattern filter.
    ''' </summary>
    Public Shared Function GetSQL_GetNextNumber(ByVal sTableName As String, _
                                                ByVal sFieldName As String, _
                                                ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal sWhere_Condition As String = "") As String


        Try

            GetSQL_GetNextNumber = " SELECT " & vbNewLine
            GetSQL_GetNextNumber &= "   CAST (" & vbNewLine
            GetSQL_GetNextNumber &= "         CASE WHEN [MaxNo] IS NULL THEN " & vbNewLine
            GetSQL_GetNextNumber &= "           0 " & vbNewLine
            GetSQL_GetNextNumber &= "         ELSE " & vbNewLine
            GetSQL_GetNextNumber &= "           [MaxNo] " & vbNewLine
            GetSQL_GetNextNumber &= "         END " & vbNewLine
            GetSQL_GetNextNumber &= "   AS BIGINT "
            GetSQL_GetNextNumber &= "   ) + 1 " & vbNewLine
            GetSQL_GetNextNumber &= "   AS [NextNumber] "
            GetSQL_GetNextNumber &= " FROM " & vbNewLine
            GetSQL_GetNextNumber &= "     ( " & vbNewLine
            GetSQL_GetNextNumber &= "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " & vbNewLine
            GetSQL_GetNextNumber &= "         FROM   [" & sTableName & "] " & vbNewLine
            ' sWhere_Condition follows the table name directly, so a non-empty value has to carry
            ' its own WHERE keyword.
            GetSQL_GetNextNumber &= "     " & sWhere_Condition 'CR 10035
            GetSQL_GetNextNumber &= "     ) [TempTable]" & vbNewLine

        Catch ex As Exception
            GetSQL_GetNextNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the index within the DataView of the first row whose sFieldName equals lFieldValue,
    ''' scanning in view order. A missing view, a view without a Table, no match, or an exception
    ''' all give -1.
    ''' </summary>
    Public Shared Function GetDataviewRowIndex(ByVal dtvDataview As DataView, _
                                               ByVal sFieldName As String, _
                                               ByVal lFieldValue As Long, _
                                               ByVal typConnection As clsConnectionVars) As Integer
        Dim iIndex As Integer

        GetDataviewRowIndex = -1

        Try
            If IsNothing(dtvDataview) Then
                Exit Function
            End If

            With dtvDataview
                If IsNothing(.Table) Then
                    Exit Function
                End If

                For iIndex = 0 To .Count - 1
                    ' Each cell is compared with lFieldValue as it comes from the row. A value
                    ' that cannot be compared raises an exception, which is reported and leaves
                    ' the result at -1.
                    If .Item(iIndex).Item(sFieldName) = lFieldValue Then
                        Return iIndex
                    End If
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that hold only a Handler. It builds a clsConnectionVars with the
    ''' handler, the handler's DatabaseObject as connector, and a new clsManageParameters bound to
    ''' the handler, then delegates to the clsConnectionVars overload. Other fields stay at their
    ''' defaults, and after an exception the function returns Nothing.
    ''' </summary>
    Public Shared Function GetSQL_MLField(ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                          ByVal sFieldName As String, _
                                          ByVal sDefaultTable As String, _
                                          ByVal sMLTable As String, _
                                          Optional ByVal sFieldAlias As String = "") As String

        Try
            Dim typConnection As New clsConnectionVars

            typConnection.chlHandler = chlHandler

            typConnection.dbcConnector = chlHandler.DatabaseObject

            typConnection.prmParameters = New ManageParameters.clsManageParameters
            typConnection.prmParameters.CentralHandler = chlHandler

            GetSQL_MLField = GetSQL_MLField(typConnection, sFieldName, sDefaultTable, sMLTable, sFieldAlias)

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class

#End Region
