<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCostUpdatePrompt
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
        Me.lblUpdatePrompt = New System.Windows.Forms.Label()
        Me.lblWouldYou = New System.Windows.Forms.Label()
        Me.chkUpdateStdCosts = New AdvancedTextBox.StdCheckBox()
        Me.btnChooseStd = New System.Windows.Forms.Button()
        Me.chkUpdateCustCosts = New AdvancedTextBox.StdCheckBox()
        Me.btnChooseCustomer = New System.Windows.Forms.Button()
        Me.lblStdInfo = New System.Windows.Forms.Label()
        Me.lblCustInfo = New System.Windows.Forms.Label()
        Me.prgProgress = New System.Windows.Forms.ProgressBar()
        Me.lblCheckInProgress = New System.Windows.Forms.Label()
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.btnRestartCheck = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtpCostDate = New AdvancedTextBox.StdDatePicker()
        Me.SuspendLayout()
        '
        'lblUpdatePrompt
        '
        Me.lblUpdatePrompt.Location = New System.Drawing.Point(12, 20)
        Me.lblUpdatePrompt.Name = "lblUpdatePrompt"
        Me.lblUpdatePrompt.Size = New System.Drawing.Size(447, 28)
        Me.lblUpdatePrompt.TabIndex = 0
        Me.lblUpdatePrompt.Text = "The changes made may affect formula costs for products using these components. "
        '
        'lblWouldYou
        '
        Me.lblWouldYou.Location = New System.Drawing.Point(13, 62)
        Me.lblWouldYou.Name = "lblWouldYou"
        Me.lblWouldYou.Size = New System.Drawing.Size(184, 20)
        Me.lblWouldYou.TabIndex = 1
        Me.lblWouldYou.Text = "Would you like to update:"
        Me.lblWouldYou.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkUpdateStdCosts
        '
        Me.chkUpdateStdCosts.AutoCheck = False
        Me.chkUpdateStdCosts.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkUpdateStdCosts.Location = New System.Drawing.Point(38, 85)
        Me.chkUpdateStdCosts.Name = "chkUpdateStdCosts"
        Me.chkUpdateStdCosts.Size = New System.Drawing.Size(346, 20)
        Me.chkUpdateStdCosts.TabIndex = 2
        Me.chkUpdateStdCosts.Text = "(%V2% of %V1%) Standard Formulation Costs"
        Me.chkUpdateStdCosts.UseVisualStyleBackColor = True
        '
        'btnChooseStd
        '
        Me.btnChooseStd.Enabled = False
        Me.btnChooseStd.Location = New System.Drawing.Point(403, 83)
        Me.btnChooseStd.Name = "btnChooseStd"
        Me.btnChooseStd.Size = New System.Drawing.Size(101, 23)
        Me.btnChooseStd.TabIndex = 3
        Me.btnChooseStd.Text = "&View/Choose..."
        Me.btnChooseStd.UseVisualStyleBackColor = True
        '
        'chkUpdateCustCosts
        '
        Me.chkUpdateCustCosts.AutoCheck = False
        Me.chkUpdateCustCosts.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkUpdateCustCosts.Location = New System.Drawing.Point(38, 142)
        Me.chkUpdateCustCosts.Name = "chkUpdateCustCosts"
        Me.chkUpdateCustCosts.Size = New System.Drawing.Size(346, 20)
        Me.chkUpdateCustCosts.TabIndex = 5
        Me.chkUpdateCustCosts.Text = "(%V2% of %V1%) Customer Product Costs + Formula Costs"
        Me.chkUpdateCustCosts.UseVisualStyleBackColor = True
        '
        'btnChooseCustomer
        '
        Me.btnChooseCustomer.Enabled = False
        Me.btnChooseCustomer.Location = New System.Drawing.Point(403, 140)
        Me.btnChooseCustomer.Name = "btnChooseCustomer"
        Me.btnChooseCustomer.Size = New System.Drawing.Size(101, 23)
        Me.btnChooseCustomer.TabIndex = 6
        Me.btnChooseCustomer.Text = "View/Choose..."
        Me.btnChooseCustomer.UseVisualStyleBackColor = True
        '
        'lblStdInfo
        '
        Me.lblStdInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStdInfo.Location = New System.Drawing.Point(35, 108)
        Me.lblStdInfo.Name = "lblStdInfo"
        Me.lblStdInfo.Size = New System.Drawing.Size(98, 20)
        Me.lblStdInfo.TabIndex = 4
        Me.lblStdInfo.Text = "More Info..."
        Me.lblStdInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCustInfo
        '
        Me.lblCustInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustInfo.Location = New System.Drawing.Point(35, 165)
        Me.lblCustInfo.Name = "lblCustInfo"
        Me.lblCustInfo.Size = New System.Drawing.Size(98, 20)
        Me.lblCustInfo.TabIndex = 7
        Me.lblCustInfo.Text = "More Info..."
        Me.lblCustInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'prgProgress
        '
        Me.prgProgress.Location = New System.Drawing.Point(217, 227)
        Me.prgProgress.Name = "prgProgress"
        Me.prgProgress.Size = New System.Drawing.Size(180, 24)
        Me.prgProgress.TabIndex = 11
        '
        'lblCheckInProgress
        '
        Me.lblCheckInProgress.Location = New System.Drawing.Point(13, 229)
        Me.lblCheckInProgress.Name = "lblCheckInProgress"
        Me.lblCheckInProgress.Size = New System.Drawing.Size(196, 20)
        Me.lblCheckInProgress.TabIndex = 10
        Me.lblCheckInProgress.Text = "Checking for Affected Products..."
        Me.lblCheckInProgress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnAbort
        '
        Me.btnAbort.Location = New System.Drawing.Point(403, 227)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(60, 24)
        Me.btnAbort.TabIndex = 12
        Me.btnAbort.Text = "&Abort"
        Me.btnAbort.UseVisualStyleBackColor = True
        '
        'btnRestartCheck
        '
        Me.btnRestartCheck.Location = New System.Drawing.Point(403, 227)
        Me.btnRestartCheck.Name = "btnRestartCheck"
        Me.btnRestartCheck.Size = New System.Drawing.Size(88, 24)
        Me.btnRestartCheck.TabIndex = 13
        Me.btnRestartCheck.Text = "&Restart Check"
        Me.btnRestartCheck.UseVisualStyleBackColor = True
        Me.btnRestartCheck.Visible = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.CausesValidation = False
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(444, 310)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 24)
        Me.btnCancel.TabIndex = 15
        Me.btnCancel.Text = "&Cancel"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(366, 310)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 14
        Me.btnSave.Text = "&Save"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(214, 190)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(110, 20)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Cost Date:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpCostDate
        '
        Me.dtpCostDate.CustomFormat = "ddd dd/MM/yyyy"
        Me.dtpCostDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpCostDate.Location = New System.Drawing.Point(330, 190)
        Me.dtpCostDate.Name = "dtpCostDate"
        Me.dtpCostDate.Size = New System.Drawing.Size(129, 20)
        Me.dtpCostDate.TabIndex = 9
        Me.dtpCostDate.Tag = "DATE_Medium"
        '
        'frmCostUpdatePrompt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(527, 341)
        Me.Controls.Add(Me.dtpCostDate)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.prgProgress)
        Me.Controls.Add(Me.lblCustInfo)
        Me.Controls.Add(Me.lblStdInfo)
        Me.Controls.Add(Me.btnAbort)
        Me.Controls.Add(Me.btnChooseCustomer)
        Me.Controls.Add(Me.btnChooseStd)
        Me.Controls.Add(Me.chkUpdateCustCosts)
        Me.Controls.Add(Me.chkUpdateStdCosts)
        Me.Controls.Add(Me.lblCheckInProgress)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblWouldYou)
        Me.Controls.Add(Me.lblUpdatePrompt)
        Me.Controls.Add(Me.btnRestartCheck)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCostUpdatePrompt"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Update Formula Costs"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblUpdatePrompt As System.Windows.Forms.Label
    Friend WithEvents lblWouldYou As System.Windows.Forms.Label
    Friend WithEvents chkUpdateStdCosts As AdvancedTextBox.StdCheckBox
    Friend WithEvents btnChooseStd As System.Windows.Forms.Button
    Friend WithEvents chkUpdateCustCosts As AdvancedTextBox.StdCheckBox
    Friend WithEvents btnChooseCustomer As System.Windows.Forms.Button
    Friend WithEvents lblStdInfo As System.Windows.Forms.Label
    Friend WithEvents lblCustInfo As System.Windows.Forms.Label
    Friend WithEvents prgProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblCheckInProgress As System.Windows.Forms.Label
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents btnRestartCheck As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dtpCostDate As AdvancedTextBox.StdDatePicker
End Class
