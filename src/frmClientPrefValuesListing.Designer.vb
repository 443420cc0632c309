<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClientPrefValuesListing
    Inherits AdvancedSearch.Listing

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkInvalidOnly = New System.Windows.Forms.CheckBox()
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnButtons
        '
        Me.pnButtons.Location = New System.Drawing.Point(0, 477)
        Me.pnButtons.Size = New System.Drawing.Size(930, 40)
        '
        'Me.btnReport
        '
        Me.btnReport.Location = New System.Drawing.Point(772, 6)
        '
        'Me.btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(694, 6)
        '
        'Me.btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(850, 6)
        '
        'Me.btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(616, 6)
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Controls.Add(Me.chkInvalidOnly)
        Me.GBoxSearch.Size = New System.Drawing.Size(914, 94)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnClrAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lstCondition, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.chkInvalidOnly, 0)
        '
        'lstCondition
        '
        Me.lstCondition.Location = New System.Drawing.Point(680, 38)
        '
        'btnClrAdvSearch
        '
        Me.btnClrAdvSearch.Location = New System.Drawing.Point(793, 12)
        Me.btnClrAdvSearch.Size = New System.Drawing.Size(112, 24)
        '
        'btnAdvSearch
        '
        Me.btnAdvSearch.Location = New System.Drawing.Point(680, 12)
        '
        'dgListing
        '
        Me.dgListing.Location = New System.Drawing.Point(8, 94)
        Me.dgListing.Size = New System.Drawing.Size(914, 358)
        '
        'Me.btnLegendAtBottom
        '
        Me.btnLegendAtBottom.LegendStartPosition = ICSGrid.eLegendWindowStartupLocation.TopLeft
        '
        'Me.btnLegend
        '
        Me.btnLegend.LegendStartPosition = ICSGrid.eLegendWindowStartupLocation.TopLeft
        '
        'chkInvalidOnly
        '
        Me.chkInvalidOnly.AutoSize = True
        Me.chkInvalidOnly.Location = New System.Drawing.Point(8, 71)
        Me.chkInvalidOnly.Name = "chkInvalidOnly"
        Me.chkInvalidOnly.Size = New System.Drawing.Size(146, 17)
        Me.chkInvalidOnly.TabIndex = 54
        Me.chkInvalidOnly.Text = "Show Invalid Entries Only"
        Me.chkInvalidOnly.UseVisualStyleBackColor = True
        '
        'frmClientPrefValuesListing
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(930, 517)
        Me.Name = "frmClientPrefValuesListing"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkInvalidOnly As CheckBox
End Class
