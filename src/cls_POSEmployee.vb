' Holds the logged-in employee's identity for data binding. Each bindable setter stores its value
' and then raises PropertyChanged with the property's name, so bound controls refresh. Logon state
' is not stored on its own but is derived from ID, which means IsLoggedOn and IsLoggedOff always
' give opposite answers for the same ID. MaxDiscount is the only property that raises no change
' notification.
Imports System.ComponentModel
Public Class cls_POSEmployee
    Implements INotifyPropertyChanged

    Private _lID As Long
    Private _bIsLoggedOn As Boolean
    Private _sEmployeeNo As String = ""
    Private _sName As String = ""
    Private _sEmployeeCardNo As String = ""
    Private _decMaxDiscount As Decimal = 0D
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Backing store for MaxDiscount, which is excluded from binding and from change notification.
    ''' </summary>
    Private _MaxDiscount As Double

    <Bindable(False) _
    > Public Property MaxDiscount() As Double
        Get
            Return _MaxDiscount
        End Get

        Set(ByVal Value As Double)
            _MaxDiscount = Value
        End Set
    End Property

    <Bindable(True) _
        > Public Property ID() As Long
        Get
            Return _lID
        End Get

        Set(ByVal Value As Long)
            _lID = Value

            ' Raised on every assignment, even when the new ID equals the old one.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
        End Set
    End Property


    <Bindable(True) _
    > Public Property Name() As String
        Get
            Return _sName
        End Get

        Set(ByVal Value As String)
            _sName = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property


    <Bindable(True) _
    > Public Property EmployeeNo() As String
        Get
            Return _sEmployeeNo
        End Get

        Set(ByVal Value As String)
            _sEmployeeNo = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EmployeeNo"))
        End Set
    End Property
    <Bindable(True) _
           > Public Property EmployeeCardNo() As String
        Get
            Return _sEmployeeCardNo
        End Get

        Set(ByVal Value As String)
            _sEmployeeCardNo = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EmployeeCardNo"))
        End Set
    End Property
    <Bindable(True) _
    > Public Property IsLoggedOn() As Boolean
        Get
            ' Logged on means a positive ID: ID 7 gives True, while ID 0 or -1 gives False.
            Return Me.ID > 0
        End Get

        Set(ByVal Value As Boolean)
            _bIsLoggedOn = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsLoggedOn"))
        End Set
    End Property

    <Bindable(True) _
    > Public Property IsLoggedOff() As Boolean
        Get
            ' Mirror of IsLoggedOn: ID 0 or any negative ID counts as logged off.
            Return Me.ID <= 0
        End Get

        Set(ByVal Value As Boolean)
            ' Stores the inverse, so setting IsLoggedOff to True records the same state as setting
            ' IsLoggedOn to False.
            _bIsLoggedOn = Not Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsLoggedOff"))
        End Set
    End Property
End Class
