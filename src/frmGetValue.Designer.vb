<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGetValue
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents txtStandard As AdvancedTextBox.StdTextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lblStandard As System.Windows.Forms.Label
    Friend WithEvents lblAdvanced As System.Windows.Forms.Label
    Friend WithEvents btnBrowseAdvanced As System.Windows.Forms.Button
    Friend WithEvents dtpDate As AdvancedTextBox.StdDatePicker
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents txtAdvanced As AdvancedTextBox.AdvancedTextBox
    Friend WithEvents pnlFooter As System.Windows.Forms.Panel
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtStandard = New AdvancedTextBox.StdTextBox()
        Me.lblStandard = New System.Windows.Forms.Label()
        Me.lblAdvanced = New System.Windows.Forms.Label()
        Me.btnBrowseAdvanced = New System.Windows.Forms.Button()
        Me.dtpDate = New AdvancedTextBox.StdDatePicker()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.pnlFooter = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.txtAdvanced = New AdvancedTextBox.AdvancedTextBox()
        Me.pnlFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtStandard
        '
        Me.txtStandard.Location = New System.Drawing.Point(125, 19)
        Me.txtStandard.Name = "txtStandard"
        Me.txtStandard.Size = New System.Drawing.Size(159, 20)
        Me.txtStandard.TabIndex = 7
        Me.txtStandard.Visible = False
        '
        'lblStandard
        '
        Me.lblStandard.Location = New System.Drawing.Point(9, 19)
        Me.lblStandard.Name = "lblStandard"
        Me.lblStandard.Size = New System.Drawing.Size(106, 20)
        Me.lblStandard.TabIndex = 6
        Me.lblStandard.Text = "Standard"
        Me.lblStandard.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblStandard.Visible = False
        '
        'lblAdvanced
        '
        Me.lblAdvanced.Location = New System.Drawing.Point(9, 36)
        Me.lblAdvanced.Name = "lblAdvanced"
        Me.lblAdvanced.Size = New System.Drawing.Size(106, 20)
        Me.lblAdvanced.TabIndex = 10
        Me.lblAdvanced.Text = "Advanced"
        Me.lblAdvanced.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAdvanced.Visible = False
        '
        'btnBrowseAdvanced
        '
        Me.btnBrowseAdvanced.Location = New System.Drawing.Point(263, 36)
        Me.btnBrowseAdvanced.Name = "btnBrowseAdvanced"
        Me.btnBrowseAdvanced.Size = New System.Drawing.Size(22, 20)
        Me.btnBrowseAdvanced.TabIndex = 12
        Me.btnBrowseAdvanced.Text = "..."
        Me.btnBrowseAdvanced.Visible = False
        '
        'dtpDate
        '
        Me.dtpDate.Checked = False
        Me.dtpDate.CustomFormat = "dd/MM/yyyy"
        Me.dtpDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpDate.Location = New System.Drawing.Point(125, 52)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(159, 20)
        Me.dtpDate.TabIndex = 14
        Me.dtpDate.Tag = "DATE_Short"
        Me.dtpDate.Visible = False
        '
        'lblDate
        '
        Me.lblDate.Location = New System.Drawing.Point(9, 52)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(106, 20)
        Me.lblDate.TabIndex = 13
        Me.lblDate.Text = "Date"
        Me.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblDate.Visible = False
        '
        'pnlFooter
        '
        Me.pnlFooter.Controls.Add(Me.btnCancel)
        Me.pnlFooter.Controls.Add(Me.btnSave)
        Me.pnlFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlFooter.Location = New System.Drawing.Point(0, 68)
        Me.pnlFooter.Name = "pnlFooter"
        Me.pnlFooter.Size = New System.Drawing.Size(291, 37)
        Me.pnlFooter.TabIndex = 27
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(212, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 24)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(134, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(12, 9)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(303, 20)
        Me.lblMessage.TabIndex = 6
        Me.lblMessage.Text = "Message"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMessage.Visible = False
        '
        'txtAdvanced
        '
        Me.txtAdvanced.AlwaysExactMatch = False
        Me.txtAdvanced.BrowseButton = Me.btnBrowseAdvanced
        Me.txtAdvanced.BrowseButtonExist = True
        Me.txtAdvanced.Code = ""
        Me.txtAdvanced.Description = ""
        Me.txtAdvanced.DetailsObject = Nothing
        Me.txtAdvanced.DisableMoveToNextField = False
        Me.txtAdvanced.DoNotBrowseEmpty = False
        Me.txtAdvanced.ID = CType(0, Long)
        Me.txtAdvanced.Location = New System.Drawing.Point(125, 36)
        Me.txtAdvanced.MenuName = ""
        Me.txtAdvanced.Mode = AdvancedTextBox.DisplayMode.ID
        Me.txtAdvanced.Name = "txtAdvanced"
        Me.txtAdvanced.NumericValue = 0.0R
        Me.txtAdvanced.ParamName = ""
        Me.txtAdvanced.SearchField1Value = ""
        Me.txtAdvanced.SearchField2Value = ""
        Me.txtAdvanced.Size = New System.Drawing.Size(133, 20)
        Me.txtAdvanced.SuppressLookup = False
        Me.txtAdvanced.TabIndex = 28
        Me.txtAdvanced.Visible = False
        '
        'frmGetValue
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(291, 105)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.txtStandard)
        Me.Controls.Add(Me.lblStandard)
        Me.Controls.Add(Me.txtAdvanced)
        Me.Controls.Add(Me.lblAdvanced)
        Me.Controls.Add(Me.btnBrowseAdvanced)
        Me.Controls.Add(Me.pnlFooter)
        Me.Controls.Add(Me.dtpDate)
        Me.Controls.Add(Me.lblDate)
        Me.Name = "frmGetValue"
        Me.Text = "Enter Value"
        Me.pnlFooter.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
