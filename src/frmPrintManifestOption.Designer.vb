<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrintManifestOption
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnContinue = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkManifest = New System.Windows.Forms.CheckBox()
        Me.chkConsignment = New System.Windows.Forms.CheckBox()
        Me.chkClientInvoice = New System.Windows.Forms.CheckBox()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.chkPickSlip = New System.Windows.Forms.CheckBox()
        Me.cmbManifestPrinter = New AdvancedTextBox.StdComboBox()
        Me.lblPrinter = New System.Windows.Forms.Label()
        Me.cmbConsignmentPrinter = New AdvancedTextBox.StdComboBox()
        Me.cmbClientInvoicePrinter = New AdvancedTextBox.StdComboBox()
        Me.cmbPickSlipPrinter = New AdvancedTextBox.StdComboBox()
        Me.grpCustomerOrderDocuments = New System.Windows.Forms.GroupBox()
        Me.cmbCategoryPrinter = New AdvancedTextBox.StdComboBox()
        Me.chkCategory = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.grpCustomerOrderDocuments.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnContinue, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnCancel, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(243, 194)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 11
        '
        'btnContinue
        '
        Me.btnContinue.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnContinue.Location = New System.Drawing.Point(3, 3)
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(67, 23)
        Me.btnContinue.TabIndex = 0
        Me.btnContinue.Text = "Continue"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(76, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'chkManifest
        '
        Me.chkManifest.Location = New System.Drawing.Point(62, 34)
        Me.chkManifest.Name = "chkManifest"
        Me.chkManifest.Size = New System.Drawing.Size(132, 21)
        Me.chkManifest.TabIndex = 2
        Me.chkManifest.Text = "Manifest"
        Me.chkManifest.UseVisualStyleBackColor = True
        '
        'chkConsignment
        '
        Me.chkConsignment.Location = New System.Drawing.Point(62, 58)
        Me.chkConsignment.Name = "chkConsignment"
        Me.chkConsignment.Size = New System.Drawing.Size(132, 21)
        Me.chkConsignment.TabIndex = 4
        Me.chkConsignment.Text = "Consignments"
        Me.chkConsignment.UseVisualStyleBackColor = True
        '
        'chkClientInvoice
        '
        Me.chkClientInvoice.Location = New System.Drawing.Point(61, 82)
        Me.chkClientInvoice.Name = "chkClientInvoice"
        Me.chkClientInvoice.Size = New System.Drawing.Size(132, 21)
        Me.chkClientInvoice.TabIndex = 6
        Me.chkClientInvoice.Text = "Client Invoices"
        Me.chkClientInvoice.UseVisualStyleBackColor = True
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.Location = New System.Drawing.Point(58, 12)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(130, 13)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "Select documents to print:"
        '
        'chkPickSlip
        '
        Me.chkPickSlip.Location = New System.Drawing.Point(61, 106)
        Me.chkPickSlip.Name = "chkPickSlip"
        Me.chkPickSlip.Size = New System.Drawing.Size(132, 21)
        Me.chkPickSlip.TabIndex = 8
        Me.chkPickSlip.Text = "Manifest Run Pick List"
        Me.chkPickSlip.UseVisualStyleBackColor = True
        '
        'cmbManifestPrinter
        '
        Me.cmbManifestPrinter.Enabled = False
        Me.cmbManifestPrinter.FormattingEnabled = True
        Me.cmbManifestPrinter.Location = New System.Drawing.Point(215, 34)
        Me.cmbManifestPrinter.Name = "cmbManifestPrinter"
        Me.cmbManifestPrinter.Size = New System.Drawing.Size(165, 21)
        Me.cmbManifestPrinter.TabIndex = 3
        '
        'lblPrinter
        '
        Me.lblPrinter.Location = New System.Drawing.Point(215, 12)
        Me.lblPrinter.Name = "lblPrinter"
        Me.lblPrinter.Size = New System.Drawing.Size(100, 13)
        Me.lblPrinter.TabIndex = 1
        Me.lblPrinter.Text = "Printer"
        Me.lblPrinter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbConsignmentPrinter
        '
        Me.cmbConsignmentPrinter.Enabled = False
        Me.cmbConsignmentPrinter.FormattingEnabled = True
        Me.cmbConsignmentPrinter.Location = New System.Drawing.Point(215, 58)
        Me.cmbConsignmentPrinter.Name = "cmbConsignmentPrinter"
        Me.cmbConsignmentPrinter.Size = New System.Drawing.Size(165, 21)
        Me.cmbConsignmentPrinter.TabIndex = 5
        '
        'cmbClientInvoicePrinter
        '
        Me.cmbClientInvoicePrinter.Enabled = False
        Me.cmbClientInvoicePrinter.FormattingEnabled = True
        Me.cmbClientInvoicePrinter.Location = New System.Drawing.Point(215, 82)
        Me.cmbClientInvoicePrinter.Name = "cmbClientInvoicePrinter"
        Me.cmbClientInvoicePrinter.Size = New System.Drawing.Size(165, 21)
        Me.cmbClientInvoicePrinter.TabIndex = 7
        '
        'cmbPickSlipPrinter
        '
        Me.cmbPickSlipPrinter.Enabled = False
        Me.cmbPickSlipPrinter.FormattingEnabled = True
        Me.cmbPickSlipPrinter.Location = New System.Drawing.Point(215, 106)
        Me.cmbPickSlipPrinter.Name = "cmbPickSlipPrinter"
        Me.cmbPickSlipPrinter.Size = New System.Drawing.Size(165, 21)
        Me.cmbPickSlipPrinter.TabIndex = 9
        '
        'grpCustomerOrderDocuments
        '
        Me.grpCustomerOrderDocuments.Controls.Add(Me.cmbCategoryPrinter)
        Me.grpCustomerOrderDocuments.Controls.Add(Me.chkCategory)
        Me.grpCustomerOrderDocuments.Location = New System.Drawing.Point(34, 138)
        Me.grpCustomerOrderDocuments.Name = "grpCustomerOrderDocuments"
        Me.grpCustomerOrderDocuments.Size = New System.Drawing.Size(355, 50)
        Me.grpCustomerOrderDocuments.TabIndex = 10
        Me.grpCustomerOrderDocuments.TabStop = False
        Me.grpCustomerOrderDocuments.Text = "Customer Order Documents"
        Me.grpCustomerOrderDocuments.Visible = False
        '
        'cmbCategoryPrinter
        '
        Me.cmbCategoryPrinter.Enabled = False
        Me.cmbCategoryPrinter.FormattingEnabled = True
        Me.cmbCategoryPrinter.Location = New System.Drawing.Point(180, 19)
        Me.cmbCategoryPrinter.Name = "cmbCategoryPrinter"
        Me.cmbCategoryPrinter.Size = New System.Drawing.Size(165, 21)
        Me.cmbCategoryPrinter.TabIndex = 1
        Me.cmbCategoryPrinter.Visible = False
        '
        'chkCategory
        '
        Me.chkCategory.Location = New System.Drawing.Point(27, 20)
        Me.chkCategory.Name = "chkCategory"
        Me.chkCategory.Size = New System.Drawing.Size(132, 20)
        Me.chkCategory.TabIndex = 0
        Me.chkCategory.Text = "Category Text"
        Me.chkCategory.UseVisualStyleBackColor = True
        Me.chkCategory.Visible = False
        '
        'frmPrintManifestOption
        '
        Me.AcceptButton = Me.btnContinue
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(401, 231)
        Me.Controls.Add(Me.grpCustomerOrderDocuments)
        Me.Controls.Add(Me.lblPrinter)
        Me.Controls.Add(Me.cmbPickSlipPrinter)
        Me.Controls.Add(Me.cmbClientInvoicePrinter)
        Me.Controls.Add(Me.cmbConsignmentPrinter)
        Me.Controls.Add(Me.cmbManifestPrinter)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.chkPickSlip)
        Me.Controls.Add(Me.chkClientInvoice)
        Me.Controls.Add(Me.chkConsignment)
        Me.Controls.Add(Me.chkManifest)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPrintManifestOption"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Print Manifest"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.grpCustomerOrderDocuments.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents btnContinue As Button
    Friend WithEvents btnCancel As Button
    Public WithEvents chkManifest As CheckBox
    Public WithEvents chkConsignment As CheckBox
    Public WithEvents chkClientInvoice As CheckBox
    Friend WithEvents lblMessage As Label
    Public WithEvents chkPickSlip As CheckBox
    Friend WithEvents cmbManifestPrinter As AdvancedTextBox.StdComboBox
    Friend WithEvents lblPrinter As Label
    Friend WithEvents cmbConsignmentPrinter As AdvancedTextBox.StdComboBox
    Friend WithEvents cmbClientInvoicePrinter As AdvancedTextBox.StdComboBox
    Friend WithEvents cmbPickSlipPrinter As AdvancedTextBox.StdComboBox
    Friend WithEvents grpCustomerOrderDocuments As GroupBox
    Friend WithEvents cmbCategoryPrinter As AdvancedTextBox.StdComboBox
    Public WithEvents chkCategory As CheckBox
End Class
