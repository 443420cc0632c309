' Lets the user review a set of products before a cost update and confirm or cancel it. The caller
' sets ConnectionObject and UpdateProducts before showing the form. On load, the grid shows a
' sorted copy of the supplied table with a header checkbox on the Selected column. Save replaces
' UpdateProducts with the grid's edited view and returns OK. Cancel returns Cancel and leaves the
' supplied view as it was.
#Region "Imports"
Imports CentralHandlerLibrary.Handler
Imports System.Reflection
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports ICSGrid.clsCheckBoxInHeader
Imports System.Math

#End Region

Public Class frmCostUpdatePromptProd

#Region "Declarations"

    Private _dtvUpdateProducts As DataView
    Private _typConnectionVars As clsConnectionVars
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _prmParam As ManageParameters.clsManageParameters = New ManageParameters.clsManageParameters()
    Private _mlpProcessor As Multilingual.Processor
#End Region

#Region "Set Connection Object"

    ''' <summary>
    ''' Set this before the form loads, because InitialiseGrid and the error handlers read the
    ''' fields it fills.
    ''' </summary>
    Public WriteOnly Property ConnectionObject() As clsConnectionVars
        Set(ByVal Value As clsConnectionVars)
            _typConnectionVars = Value
            _chlHandler = Value.chlHandler
            _dbcConnector = Value.dbcConnector
            _prmParam = Value.prmParameters
            _mlpProcessor = Value.mlpProcessor
        End Set

    End Property

#End Region

#Region "Properties"
    ''' <summary>
    ''' Before the form is shown, this holds the caller's view. After Save, it holds the grid's
    ''' copied and sorted view.
    ''' </summary>
    Public Property UpdateProducts() As DataView
        Get
            Return _dtvUpdateProducts
        End Get
        Set(ByVal value As DataView)
            _dtvUpdateProducts = value
        End Set
    End Property

#End Region


#Region "Form Load"

    Private Sub frmCostUpdatePromptProd_Load(ByVal sender As Object, _
                                       ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            InitialiseGrid()
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "InitialiseGrid"

    Private Sub InitialiseGrid()
        Try
            ' Copying the table keeps grid edits away from the caller's data until Save. That is
            ' why Cancel needs no rollback.
            Dim dtvTempView As DataView = New DataView(_dtvUpdateProducts.Table.Copy())
            ' The table must have ProductCode and CustomerCode columns, or setting Sort throws and
            ' the error goes to the handler.
            dtvTempView.Sort = "ProductCode, CustomerCode"

            grdProducts.InitialiseGrid("grdCostUpdateProducts", _typConnectionVars.dbcConnector, _typConnectionVars.chlHandler)
            Dim chkSelect As ICSGrid.clsCheckBoxInHeader = New ICSGrid.clsCheckBoxInHeader(Me.gdvProducts, "Selected", -1)
            ' FixedWidth is set only when the grid layout includes a Selected column.
            If Not Me.gdvProducts.Columns("Selected") Is Nothing Then
                Me.gdvProducts.Columns("Selected").OptionsColumn.FixedWidth = True
            End If

            grdProducts.DataSource = dtvTempView

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


#Region "Overide Exit"

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' This picks up the user's checkbox choices, because the copy bound to the grid has
            ' taken their edits.
            _dtvUpdateProducts = grdProducts.DataSource
            DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            DialogResult = DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
