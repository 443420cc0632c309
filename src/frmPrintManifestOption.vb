' A dialog where the user ticks which documents to print and picks a printer for each, then closes
' with OK or Cancel for the caller to read. On load it stacks the visible optional checkboxes
' under the manifest checkbox and resizes the form. It then collects the visible checkboxes and
' printer combos, both on the form and one group box deep, fills each combo with the installed
' printers and applies the preview rule. A checkbox "chkX" is paired with the combo "cmbXPrinter",
' and ticking the box enables that combo. ConnectionObject and PreviewManifest should be set
' before the form loads.
Imports System.Drawing.Printing

Public Class frmPrintManifestOption

    ''' <summary>
    ''' When true and the manifest is the only ticked document, every printer combo is hidden.
    ''' </summary>
    Private _bPreviewManifest As Boolean

    Public Property PreviewManifest As Boolean
        Get
            Return _bPreviewManifest
        End Get
        Set(value As Boolean)
            _bPreviewManifest = value
        End Set
    End Property

    ''' <summary>
    ''' Load uses this for control visibility, and every Catch block calls its handler, so it must
    ''' be set before Load.
    ''' </summary>
    Private _typConnection As clsConnectionVars

    Public Property ConnectionObject As clsConnectionVars
        Get
            Return _typConnection
        End Get
        Set(value As clsConnectionVars)
            _typConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Filled once during Load; CountChecked counts the ticked boxes in this list.
    ''' </summary>
    Private _lstCheckboxControls As New List(Of CheckBox)

    ''' <summary>
    ''' Every combo in this list gets the printer list and is shown or hidden as a group.
    ''' </summary>
    Private _lstPrintCombos As New List(Of ComboBox)

    Private Sub btnContinue_Click(sender As Object, e As EventArgs) Handles btnContinue.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private _sInstalledPrinters As PrinterSettings.StringCollection

    Private Sub frmPrintManifestOption_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            _sInstalledPrinters = PrinterSettings.InstalledPrinters
            ' Each visible checkbox goes 3 pixels below the last visible one. For example, a
            ' manifest box at Top 10 with Height 17 puts consignment at 30. Hidden boxes are
            ' skipped so no gap is left, and each combo copies its checkbox's Top and visibility.
            Dim lastCheckbox As CheckBox = chkManifest

            If chkConsignment.Visible Then
                chkConsignment.Top = lastCheckbox.Top + lastCheckbox.Height + 3
                cmbConsignmentPrinter.Top = chkConsignment.Top
                lastCheckbox = chkConsignment
            End If
            cmbConsignmentPrinter.Visible = chkConsignment.Visible

            If chkClientInvoice.Visible Then
                chkClientInvoice.Top = lastCheckbox.Top + lastCheckbox.Height + 3
                cmbClientInvoicePrinter.Top = chkClientInvoice.Top
                lastCheckbox = chkClientInvoice
            End If
            cmbClientInvoicePrinter.Visible = chkClientInvoice.Visible

            If chkPickSlip.Visible Then
                chkPickSlip.Top = lastCheckbox.Top + lastCheckbox.Height + 3
                cmbPickSlipPrinter.Top = chkPickSlip.Top
                lastCheckbox = chkPickSlip
            End If

            cmbPickSlipPrinter.Visible = chkPickSlip.Visible

            ' Without the group the form shrinks by a fixed 93; with it the height becomes the
            ' group's bottom edge plus 91.
            If Not grpCustomerOrderDocuments.Visible Then
                Me.Height = Me.Height - 93
            Else
                Me.Height = grpCustomerOrderDocuments.Top + grpCustomerOrderDocuments.Height + 91
            End If

            For Each CurrentControl As Control In Me.Controls
                If clsCommonFunctions.IsControlVisible(CurrentControl, _typConnection) Then
                    If TypeOf CurrentControl Is CheckBox Then
                        _lstCheckboxControls.Add(CType(CurrentControl, CheckBox))
                        AddHandler DirectCast(CurrentControl, CheckBox).CheckedChanged, AddressOf Checkbox_CheckChanged
                        ' Substring(3) drops the "chk" prefix, so chkConsignment maps to
                        ' cmbConsignmentPrinter, which starts enabled only if the box is already
                        ' ticked.
                        Dim cmbX As ComboBox = CurrentControl.Parent.Controls("cmb" & CurrentControl.Name.Substring(3) & "Printer")
                        cmbX.Enabled = DirectCast(CurrentControl, CheckBox).Checked
                    ElseIf TypeOf CurrentControl Is ComboBox Then
                        _lstPrintCombos.Add(DirectCast(CurrentControl, ComboBox))
                    End If
                End If

                ' Checkboxes inside the group only get the handler here, so their combos keep
                ' their designer Enabled state until the box is first toggled.
                If TypeOf CurrentControl Is GroupBox And clsCommonFunctions.IsControlVisible(CurrentControl, _typConnection) Then
                    For Each groupboxControl As Control In CurrentControl.Controls
                        If clsCommonFunctions.IsControlVisible(groupboxControl, _typConnection) Then
                            If TypeOf groupboxControl Is CheckBox Then
                                _lstCheckboxControls.Add(CType(groupboxControl, CheckBox))
                                AddHandler DirectCast(groupboxControl, CheckBox).CheckedChanged, AddressOf Checkbox_CheckChanged
                            ElseIf TypeOf groupboxControl Is ComboBox Then
                                _lstPrintCombos.Add(DirectCast(groupboxControl, ComboBox))
                            End If
                        End If
                    Next
                End If
            Next

            ' The lists must be complete before this point, and CountChecked runs last so the
            ' starting combo visibility matches the ticked boxes.
            PopulatePrintCombos()
            CountChecked()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub Checkbox_CheckChanged(sender As Object, e As EventArgs)
        Try
            Dim lastCheckbox As CheckBox = sender
            ' This uses the same name mapping as Load; a checkbox with no matching combo gives
            ' Nothing and is skipped.
            Dim cmbX As ComboBox = lastCheckbox.Parent.Controls("cmb" & lastCheckbox.Name.Substring(3) & "Printer")
            If cmbX IsNot Nothing Then
                cmbX.Enabled = lastCheckbox.Checked
            End If
            CountChecked()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub CountChecked()
        Try
            Dim iCount As Integer = 0
            For Each cItem In _lstCheckboxControls
                If cItem.Checked Then iCount += 1
            Next

            ' If only the manifest is ticked and preview is on, iCount is 1 and the combos are
            ' hidden. Any other state shows them again, but only when the manifest combo is hidden
            ' at that moment.
            If iCount = 1 And chkManifest.Checked And _bPreviewManifest Then
                ShowHidePrintCombo(False)
            ElseIf Not cmbManifestPrinter.Visible Then
                ShowHidePrintCombo(True)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub ShowHidePrintCombo(bShow As Boolean)
        Try
            ' Visibility is set on every collected combo alike, whether or not its checkbox is
            ' ticked.
            For Each cbX As ComboBox In _lstPrintCombos
                cbX.Visible = bShow
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub PopulatePrintCombos()
        Try
            Dim sDefaultPrinter As String
            ' A new PrinterSettings takes the system default printer as its PrinterName; both
            ' names are upper-cased so the match ignores case.
            Dim oPrinterSettings As New Drawing.Printing.PrinterSettings()
            sDefaultPrinter = oPrinterSettings.PrinterName
            If sDefaultPrinter <> "" Then sDefaultPrinter = sDefaultPrinter.ToUpper
            For Each cbX In _lstPrintCombos
                ' BeginUpdate holds off repainting while the items are added.
                cbX.BeginUpdate()
                For Each sPrinter As String In _sInstalledPrinters
                    cbX.Items.Add(sPrinter)
                    ' The default printer's entry is selected in every combo; if there is no
                    ' default, nothing is selected.
                    If sDefaultPrinter <> "" And sDefaultPrinter = sPrinter.ToUpper Then
                        cbX.SelectedItem = cbX.Items(cbX.Items.Count - 1)
                    End If
                Next
                cbX.EndUpdate()
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
