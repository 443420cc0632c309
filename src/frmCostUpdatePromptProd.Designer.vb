<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCostUpdatePromptProd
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
        Me.grdProducts = New ICSGrid.XtraDBGrid()
        Me.gdvProducts = New ICSGrid.XtraDBGridView()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        CType(Me.grdProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdProducts
        '
        Me.grdProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grdProducts.FieldCalculationObject = Nothing
        Me.grdProducts.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdProducts.GetLastKey = System.Windows.Forms.Keys.None
        Me.grdProducts.GridColumnInfo = Nothing
        Me.grdProducts.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdProducts.Location = New System.Drawing.Point(9, 9)
        Me.grdProducts.MainView = Me.gdvProducts
        Me.grdProducts.Name = "grdProducts"
        Me.grdProducts.NextControl = Nothing
        Me.grdProducts.PreviousControl = Nothing
        Me.grdProducts.QueryObject = Nothing
        Me.grdProducts.ShowTopRow = CType(0, Long)
        Me.grdProducts.Size = New System.Drawing.Size(679, 390)
        Me.grdProducts.TabIndex = 0
        Me.grdProducts.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvProducts})
        '
        'gdvProducts
        '
        Me.gdvProducts.GridControl = Me.grdProducts
        Me.gdvProducts.Name = "gdvProducts"
        Me.gdvProducts.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvProducts.OptionsCustomization.AllowFilter = False
        Me.gdvProducts.OptionsCustomization.AllowGroup = False
        Me.gdvProducts.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvProducts.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvProducts.OptionsNavigation.UseTabKey = False
        Me.gdvProducts.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvProducts.OptionsView.ShowGroupPanel = False
        Me.gdvProducts.OptionsView.ShowIndicator = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.CausesValidation = False
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(617, 414)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 24)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.Text = "&Cancel"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(539, 414)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 18
        Me.btnSave.Text = "&Select"
        '
        'frmCostUpdatePromptProd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(700, 443)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.grdProducts)
        Me.Name = "frmCostUpdatePromptProd"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select products to update costs for"
        CType(Me.grdProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grdProducts As ICSGrid.XtraDBGrid
	Friend WithEvents gdvProducts As ICSGrid.XtraDBGridView
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
End Class
