' Data classes for the point-of-sale layer: a sales order line that notifies bound controls when
' its values change, a screen record whose shared fields hold one set of working objects, terminal
' group, machine and screen link records, and a textbox with save and delete steps. Most classes
' tag their fields with cls_Sync attributes, and several of these name a lookup table such as
' POSTerminalGroup, Till or POSScreen for an ID column. On the order line, UOMConvQty must be set
' before QtyOrdered or QtyShipped, because those setters copy a converted stock quantity at the
' moment they run.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ICS_Security
Imports ICS_Enums
Imports icsSync

''' <summary>
''' POS Transaction Sales Order Line Class
''' </summary>
Public Class cls_POSSalesOrderLine
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Backing fields for the bindable properties below; each setter stores the value and then
    ''' raises PropertyChanged with the property's own name, so a bound control re-reads it.
    ''' </summary>
    Private _lID As Long
    Private _lSalesOrderID As Long
    Private _sLineNumber As String
    Private _lProductID As Long
    Private _sProductDesc As String
    Private _dblQtyOrdered As Double
    Private _dblQtyShipped As Double
    Private _decUnitPrice As Decimal
    Private _decUnitPriceInclTax As Decimal
    Private _dblTax As Double
    Private _dblLineTotal As Double
    Private _dblLineExtension As Double
    Private _dblDiscPercentage As Double
    Private _dblDiscountAmount As Double
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The event name string must match the property name exactly, or a bound control will not
    ''' refresh.
    ''' </summary>
    <Bindable(True)> Public Property ID() As Long
        Set(ByVal value As Long)
            _lID = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ID"))
        End Set

        Get
            Return _lID
        End Get
    End Property

    <Bindable(True)> Public Property SalesOrderID() As Long
        Set(ByVal value As Long)
            _lSalesOrderID = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SalesOrderID"))
        End Set

        Get
            Return _lSalesOrderID
        End Get
    End Property

    <Bindable(True)> Public Property LineNumber() As String
        Set(ByVal value As String)
            _sLineNumber = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LineNumber"))
        End Set
        Get
            Return _sLineNumber
        End Get
    End Property

    <Bindable(True)> Public Property ProductID() As Long
        Set(ByVal value As Long)
            _lProductID = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProductID"))
        End Set
        Get
            Return _lProductID
        End Get
    End Property

    <Bindable(True)> Public Property ProductDesc() As String
        Set(ByVal value As String)
            _sProductDesc = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProductDesc"))
        End Set
        Get
            Return _sProductDesc
        End Get
    End Property

    ''' <summary>
    ''' The setter also fills SOHQtyOrdered with the quantity times UOMConvQty. With UOMConvQty at
    ''' 12, a QtyOrdered of 2 gives 24. If UOMConvQty is still 0 at that point, it gives 0, and a
    ''' later change to UOMConvQty does not recompute it.
    ''' </summary>
    <Bindable(True)> Public Property QtyOrdered() As Double
        Set(ByVal value As Double)
            _dblQtyOrdered = value
            Me.SOHQtyOrdered = _dblQtyOrdered * Me.UOMConvQty
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("QtyOrdered"))
        End Set
        Get
            Return _dblQtyOrdered
        End Get
    End Property

    ''' <summary>
    ''' Works like QtyOrdered and fills SOHQtyShipped with the converted value. Unlike the
    ''' properties around it, it has no Bindable attribute and raises no PropertyChanged, so a bound
    ''' control is not told of a change.
    ''' </summary>
    Public Property QtyShipped() As Double
        Set(ByVal value As Double)
            _dblQtyShipped = value
            Me.SOHQtyShipped = _dblQtyShipped * Me.UOMConvQty
        End Set
        Get
            Return _dblQtyShipped
        End Get
    End Property
    <Bindable(True)> Public Property UnitPrice() As Decimal
        Set(ByVal value As Decimal)
            _decUnitPrice = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("UnitPrice"))
        End Set
        Get
            Return _decUnitPrice
        End Get
    End Property
    <Bindable(True)> Public Property UnitPriceInclTax() As Decimal
        Set(ByVal value As Decimal)
            _decUnitPriceInclTax = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("UnitPriceInclTax"))
        End Set
        Get
            Return _decUnitPriceInclTax
        End Get
    End Property

    <Bindable(True)> Public Property Tax() As Double '1.14 Use Double for Tax %
        Set(ByVal value As Double)
            _dblTax = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Tax"))
        End Set
        Get
            Return _dblTax
        End Get
    End Property
    <Bindable(True)> Public Property LineTotal() As Double
        Set(ByVal value As Double)
            _dblLineTotal = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LineTotal"))
        End Set
        Get
            Return _dblLineTotal
        End Get
    End Property
    <Bindable(True)> Public Property LineExtension() As Double
        Set(ByVal value As Double)
            _dblLineExtension = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LineExtension"))
        End Set
        Get
            Return _dblLineExtension
        End Get
    End Property
    <Bindable(True)> Public Property DiscPercentage() As Double
        Set(ByVal value As Double)
            _dblDiscPercentage = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DiscPercentage"))
        End Set
        Get
            Return _dblDiscPercentage
        End Get
    End Property
    <Bindable(True)> Public Property DiscountAmount() As Double
        Set(ByVal value As Double)
            _dblDiscountAmount = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DiscountAmount"))
        End Set
        Get
            Return _dblDiscountAmount
        End Get
    End Property
    ''' <summary>
    ''' The auto-properties from here on raise no PropertyChanged, so a control bound to them is not
    ''' refreshed when they change.
    ''' </summary>
    Public Property ParamUOMID As Long
    Public Property _ProductGroupID As Long
    Public Property _ProductStyleID As Long
    Public Property _ProductCode As String
    ''' <summary>
    ''' The YesNoType flags here and below start as No unless they are set.
    ''' </summary>
    Public Property _NonInventory As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Property ProductUOMID As Long
    Public Property SalesUOMID As Long
    Public Property PrincipalID As Long
    Public Property UOMConvQty As Double
    Public Property SOHQtyOrdered As Double
    Public Property SOHQtyShipped As Double
    Public Property TaxID As Long
    Public Property TaxRate As Double
    Public Property DespatchDate As Date
    Public Property WarehouseID As Long
    Public Property PromotionPriceID As Long
    Public Property Comment As String
    Public Property CataloguePrice As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Property ManualPrice As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Property HideOnReceipt As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Property ExcludeFromSalesStats As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' Each line gets its own empty list, so the list is not Nothing unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Public Property BatchDetailLines As System.Collections.Generic.List(Of cls_SalesOrderBatchDetail) = New List(Of cls_SalesOrderBatchDetail)
    ''' <summary>
    ''' Reports the larger of the two converted quantities. With SOHQtyOrdered at 24 and
    ''' SOHQtyShipped at 36, it returns 36. When both are 0, it returns 0.
    ''' </summary>
    Public ReadOnly Property SOHQty As Double
        Get
            Return System.Math.Max(Me.SOHQtyOrdered, Me.SOHQtyShipped)
        End Get
    End Property
End Class
''' <summary>
''' Screen record tagged for both the POSScreen table mapping and sync. Besides its own fields, it
''' exposes Shared working objects that all code in the process reaches through the class.
''' </summary>
<cls_POSAttribute.Table("POSScreen")>
<cls_Sync.Table("POSScreen", True)>
Public Class cls_POSScreen
    Inherits cls_POSAttributeBase
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _Barcode As String
    ''' <summary>
    ''' Description and Active start as an empty string and Yes, so a new screen is active by
    ''' default.
    ''' </summary>
    <cls_Sync.Field(True, , )>
    Public Description As String = ""
    <cls_Sync.Field(True, , )>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    <cls_Sync.Field(False, , )>
    Public Property Barcode As String
        Get
            Return _Barcode
        End Get
        Set(value As String)
            _Barcode = value
        End Set
    End Property

    Private _ScreenName As String
    ''' <summary>
    ''' The attribute passes "Name" in its third position, where the other fields leave it blank, so
    ''' this property is tied to that name rather than to ScreenName.
    ''' </summary>
    <cls_Sync.Field(True, , "Name")>
    Public Property ScreenName As String
        Get
            Return _ScreenName
        End Get
        Set(value As String)
            _ScreenName = value
        End Set
    End Property

    Public AdditionalLogging As Boolean
    Public LaybyWithheldPercentage As Decimal

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Shared fields: there is one instance of each for the whole process, not one per screen.
    ''' Assigning a new object here replaces it for every caller, and the connection constructor
    ''' below writes into Debtor and LoyaltyCustomer each time it runs.
    ''' </summary>
    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared Debtor As New cls_POSDebtor

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared Employee As New cls_POSEmployee With {.Name = ""}

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared SalesOrder As New cls_POSSalesOrder

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared SalesOrderLine As New cls_POSSalesOrderLine

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared Product As New cls_POSOrderProduct

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared LoyaltyCustomer As New cls_POSLoyaltyCustomer

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared Till As New cls_POSTill

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared TillTransaction As New cls_POSTillTransaction

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared Payout As New cls_POSPayout

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared Activity As New cls_POSActivityLog

    ''' <summary>
    ''' A separate order object from SalesOrder, so a return can be held without disturbing the
    ''' order in progress.
    ''' </summary>
    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared SalesOrderForReturn As New cls_POSSalesOrder

    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared StockTake As New cls_POSStocktake
    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared GiftCard As New cls_POSGiftCard
    <cls_Sync.Field(False, , )>
    <Bindable(True)> Public Shared PurchaseOrder As New cls_POS_PurchaseOrder

    ''' <summary>
    ''' Reads no parameters. LaybyWithheldPercentage stays 0 and the shared phone type IDs are left
    ''' as they are.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub
    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)
        ' With no connection, every parameter lookup is skipped and LaybyWithheldPercentage stays
        ' 0.
        If Not typConnection Is Nothing Then
            ' The home phone type is the TELEPHONE_TYPE parameter with FlagField1 and FlagField3
            ' both 0. The mobile type is the one with FlagField3 = 1. Each ID is copied to
            ' LoyaltyCustomer so that both shared objects use the same types.
            Debtor.HomePhoneTypeID = ManageParameters.clsParam.GetParam(" WHERE Param = 'TELEPHONE_TYPE' AND FlagField1 = 0 AND FlagField3 = 0", typConnection.chlHandler).ID
            LoyaltyCustomer.HomePhoneTypeID = Debtor.HomePhoneTypeID
            Debtor.MobilePhoneTypeID = ManageParameters.clsParam.GetParam(" WHERE Param = 'TELEPHONE_TYPE' AND FlagField3 = 1", typConnection.chlHandler).ID
            LoyaltyCustomer.MobilePhoneTypeID = Debtor.MobilePhoneTypeID
            ' Val reads only the leading numeric part of TextField1, so "10" gives 10 and a
            ' non-numeric value gives 0. The Double result is stored as a Decimal.
            Me.LaybyWithheldPercentage = Val(ManageParameters.clsParam.GetParam(" WHERE Param = 'POS_LAYBYS' AND Code = 'WITHHELD_PERCENTAGE'", typConnection.chlHandler).TextField1)
        End If
    End Sub

End Class
<cls_Sync.Table("POSTerminalGroup", True)>
Public Class cls_POSTerminalGroup
    Inherits cls_Sync
    <cls_Sync.Field(False, , )>
    Public ID As Long
    <cls_Sync.Field(True, , )>
    Public Name As String = ""
    <cls_Sync.Field(True, , )>
    Public Description As String = ""
    <cls_Sync.Field(True, , )>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

End Class
<cls_Sync.Table("POSTerminalGroupMachine", True)>
Public Class cls_POSTerminalGroupMachine
    Inherits cls_Sync
    <cls_Sync.Field(False, , )>
    Public ID As Long
    ''' <summary>
    ''' The field is named POSScreenGroupID here, but DBFieldName ties it to POSTerminalGroupID,
    ''' looked up through the POSTerminalGroup table.
    ''' </summary>
    <cls_Sync.Field(True, GetType(DBStructure.cls_POSTerminalGroup), DBFieldName:="POSTerminalGroupID", GUIDLookup:=True, GUIDLookupTable:="POSTerminalGroup")>
    Public POSScreenGroupID As Long
    <cls_Sync.Field(True, , )>
    Public MachineName As String
    <cls_Sync.Field(True, , )>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <cls_Sync.Field(True, , )>
    Public FriendlyName As String
    ''' <summary>
    ''' TillID is looked up through the Till table. The Till object below is tagged False and starts
    ''' as a new empty cls_Till on each machine record.
    ''' </summary>
    <cls_Sync.Field(True, GetType(DBStructure.cls_Till), GUIDLookup:=True, GUIDLookupTable:="Till")>
    Public TillID As Long
    <cls_Sync.Field(False, , )>
    Public Till As New cls_Till()
End Class
<cls_Sync.Table("POSTerminalGroupScreen", True)>
Public Class cls_POSTerminalGroupScreen
    Inherits cls_Sync
    <cls_Sync.Field(False, , )>
    Public ID As Long
    ''' <summary>
    ''' Uses the same POSTerminalGroupID mapping as the machine record. POSScreenID is looked up
    ''' through POSScreen, and the two name fields are tagged False.
    ''' </summary>
    <cls_Sync.Field(True, GetType(DBStructure.cls_POSTerminalGroup), DBFieldName:="POSTerminalGroupID", GUIDLookup:=True, GUIDLookupTable:="POSTerminalGroup")>
    Public POSScreenGroupID As Long
    <cls_Sync.Field(False, , )>
    Public POSScreenGroupName As String
    <cls_Sync.Field(True, GetType(DBStructure.cls_POSScreen), GUIDLookup:=True, GUIDLookupTable:="POSScreen")>
    Public POSScreenID As Long
    Private _sScreenName As String

    <cls_Sync.Field(False, , )>
    Public Property ScreenName As String
        Get
            Return _sScreenName
        End Get
        Set(value As String)
            _sScreenName = value
        End Set
    End Property

End Class
<cls_Sync.Table("POSTextbox", True)>
<cls_POSAttribute.Table("POSTextbox")>
Public Class cls_POSTextbox
    Inherits cls_POSAttributeBase
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private _sName As String = ""
    Private _sDescription As String = ""
    Private _lstDataBinding As New List(Of cls_POSDataBinding)
    Private _lstClickFunction As New List(Of cls_POSClickFunction)
    ''' <summary>
    ''' Redeclares the base ReferenceTypeID only to attach a sync attribute. Reads and writes go
    ''' straight through to MyBase.
    ''' </summary>
    <cls_Sync.Field(False, , )>
    Public Property ReferenceTypeID As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(value As Long)
            MyBase.ReferenceTypeID = value
        End Set
    End Property
    <cls_Sync.Field(True, , )>
    Public Property Name As String
        Get
            Return _sName
        End Get

        Set(value As String)
            _sName = value
        End Set
    End Property
    <cls_Sync.Field(True, , )>
    Public Property Description As String
        Get
            Return _sDescription
        End Get
        Set(value As String)
            _sDescription = value
        End Set
    End Property
    <cls_Sync.Field(True, GetType(DBStructure.cls_POSGroup), GUIDLookup:=True, GUIDLookupTable:="POSGroup")>
    Public POSGroupID As Long
    <cls_Sync.Field(False, , )>
    Public Property DataBindingList As List(Of cls_POSDataBinding)
        Get
            Return _lstDataBinding
        End Get

        Set(value As List(Of cls_POSDataBinding))
            _lstDataBinding = value
        End Set
    End Property
    <cls_Sync.Field(False, , )>
    Public Property ClickFunctionList As List(Of cls_POSClickFunction)
        Get
            Return _lstClickFunction
        End Get

        Set(value As List(Of cls_POSClickFunction))
            _lstClickFunction = value
        End Set
    End Property

    ''' <summary>
    ''' Does not call the connection constructor, so typConnection is whatever the parameterless
    ''' base constructor leaves. SaveObject and DeleteObject pass that value to clsPOSTextbox.
    ''' </summary>
    Sub New()

    End Sub
    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)
    End Sub
    ''' <summary>
    ''' Writes the textbox row first and then calls the base Save. If SaveObject throws, the base
    ''' Save does not run. It always returns Nothing.
    ''' </summary>
    Public Function Save()
        SaveObject()
        MyBase.Save()
        Return Nothing
    End Function
    Public Sub SaveObject()
        Try
            ' An ID of 0 means the row has not been written yet, so it is inserted. Any other ID,
            ' negative ones included, goes to the update.
            If ID = 0 Then
                clsPOSTextbox.InsertPOSTextbox(Me, typConnection)
            Else
                clsPOSTextbox.UpdatePOSTextbox(Me, typConnection)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' The reverse order of Save: the base Delete runs before the textbox row is removed.
    ''' </summary>
    Public Function Delete()
        MyBase.Delete()
        DeleteObject()
        Return Nothing
    End Function
    Public Sub DeleteObject()
        ' Only positive IDs reach the delete call. A textbox with ID 0, never saved, or with a
        ' negative ID is skipped without error.
        If Me.ID > 0 Then
            clsPOSTextbox.DeletePOSTextbox(Me, typConnection)
        End If
    End Sub
End Class
