' Adapts a cls_PurchaseOrder for data binding. ID, TotalCartons and StatusID read and write
' straight through to the wrapped order, and OrderNumber is derived from it. StatusCode and
' StatusDesc are kept in a separate cls_Param that is not part of the wrapped order. Only the
' TotalCartons, StatusCode and StatusDesc setters raise PropertyChanged, each with its own
' property name.
Imports ManageParameters

Public Class cls_POS_PurchaseOrder
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Nothing here links this to StatusID, so setting one leaves the other unchanged.
    ''' </summary>
    Private _typStatus As New cls_Param
    Private _PurchaseOrderClass As cls_PurchaseOrder

    ''' <summary>
    ''' An empty order is assigned at once because every pass-through property dereferences
    ''' PurchaseOrderClass.
    ''' </summary>
    Public Sub New()
        PurchaseOrderClass = New cls_PurchaseOrder
    End Sub

    <System.ComponentModel.Bindable(False)> _
    Public Property PurchaseOrderClass As cls_PurchaseOrder
        Get
            Return _PurchaseOrderClass
        End Get
        Set(ByVal value As cls_PurchaseOrder)
            _PurchaseOrderClass = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property ID As Long
        Get
            Return PurchaseOrderClass.ID
        End Get
        Set(ByVal value As Long)
            PurchaseOrderClass.ID = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public ReadOnly Property OrderNumber As String
        Get
            ' An order with ID 0 shows a blank number. Otherwise, for example, OrderNo 1001 and
            ' BackOrderNo 2 give "1001-2".
            Return If(PurchaseOrderClass.ID = 0, "", PurchaseOrderClass.OrderNo & "-" & PurchaseOrderClass.BackOrderNo)
        End Get
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property TotalCartons As Integer
        Get
            Return PurchaseOrderClass.TotalCartons
        End Get
        Set(ByVal value As Integer)
            PurchaseOrderClass.TotalCartons = value

            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TotalCartons"))
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property StatusID As Long
        Get
            Return PurchaseOrderClass.StatusID
        End Get
        Set(ByVal value As Long)
            PurchaseOrderClass.StatusID = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property StatusCode As String
        Get
            Return _typStatus.Code
        End Get
        Set(ByVal value As String)
            _typStatus.Code = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("StatusCode"))
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property StatusDesc As String
        Get
            Return _typStatus.Description
        End Get
        Set(ByVal value As String)
            _typStatus.Description = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("StatusDesc"))
        End Set
    End Property

End Class
