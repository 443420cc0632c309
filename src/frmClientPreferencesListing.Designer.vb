Imports System.ComponentModel
Imports AdvancedSearch

Partial Public Class frmClientPreferencesListing
    Inherits Listing

    Friend WithEvents lblSQLIsolationInUse As Label

    Private components As IContainer

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblSQLIsolationInUse = New System.Windows.Forms.Label()
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnButtons
        '
        Me.pnButtons.Size = New System.Drawing.Size(839, 40)
        Me.btnReport.Location = New System.Drawing.Point(682, 8)
        Me.btnExport.Location = New System.Drawing.Point(605, 8)
        Me.btnExit.Location = New System.Drawing.Point(759, 8)
        Me.btnSelect.Location = New System.Drawing.Point(528, 8)
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Controls.Add(Me.lblSQLIsolationInUse)
        Me.GBoxSearch.Size = New System.Drawing.Size(823, 92)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblSQLIsolationInUse, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnClrAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lstCondition, 0)
        Me.lstCondition.Location = New System.Drawing.Point(591, 40)
        Me.btnClrAdvSearch.Location = New System.Drawing.Point(707, 14)
        Me.btnAdvSearch.Location = New System.Drawing.Point(591, 14)
        '
        'dgListing
        '
        Me.dgListing.Size = New System.Drawing.Size(823, 335)
        '
        'lblSQLIsolationInUse
        '
        Me.lblSQLIsolationInUse.AutoSize = True
        Me.lblSQLIsolationInUse.Location = New System.Drawing.Point(9, 60)
        Me.lblSQLIsolationInUse.Name = "lblSQLIsolationInUse"
        Me.lblSQLIsolationInUse.Size = New System.Drawing.Size(172, 13)
        Me.lblSQLIsolationInUse.TabIndex = 54
        Me.lblSQLIsolationInUse.Text = "SQL Database isolation leve in use"
        '
        'frmClientPreferencesListing
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(839, 492)
        Me.Name = "frmClientPreferencesListing"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
