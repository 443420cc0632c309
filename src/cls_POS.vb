' Defines the point-of-sale data classes: bindable product entries for the order screen, product
' search and kit rows, parked orders, payments and payment summaries, and the POSProduct and
' POSProductGroup records. cls_POSOrderProduct raises PropertyChanged from its bindable setters so
' bound controls can refresh. The parked order, POSProduct and POSProductGroup classes carry Sync
' attributes that mark which members are synchronised and which foreign keys are resolved by GUID
' lookup against a named table. cls_POSProduct saves and deletes itself through clsPOSProduct and
' clsPOSProductGroup, using the typConnection inherited from cls_POSAttributeBase, and creates its
' group link right after its own insert.
Imports DBConnector
Imports System.ComponentModel
Imports System.Drawing
Imports Sync = icsSync.cls_Sync

''' <summary>
''' Product entry for the order screen; each bindable setter stores the value first and then raises
''' PropertyChanged with the property's own name, so listeners read the new value.
''' </summary>
Public Class cls_POSOrderProduct
    Implements INotifyPropertyChanged

    Private _lID As Long
    Private _sCode As String = ""
    Private _sShortDescription As String = ""
    Private _sLongDescription As String = ""
    Private _sProductSearchString As String = ""
    Private _imgProductImage As Image
    Private _ynIsAccessoryKit As YesNoType

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    <Bindable(True)>
    Public Property ID As Long
        Get
            Return _lID
        End Get
        Set(value As Long)
            _lID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
        End Set
    End Property

    <Bindable(True)>
    Public Property Code As String
        Get
            Return _sCode
        End Get
        Set(value As String)
            _sCode = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Code"))
        End Set
    End Property

    <Bindable(True)>
    Public Property ShortDescription As String
        Get
            Return _sShortDescription
        End Get
        Set(value As String)
            _sShortDescription = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShortDescription"))
        End Set
    End Property

    <Bindable(True)>
    Public Property LongDescription As String
        Get
            Return _sLongDescription
        End Get
        Set(value As String)
            _sLongDescription = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LongDescription"))
        End Set
    End Property

    <Bindable(True)>
    Public Property ProductImage As Image
        Get
            ' With no image set, the getter builds a fresh blank 100x100 bitmap on every read
            ' rather than returning Nothing, so callers never get a null image.
            If _imgProductImage Is Nothing Then
                Return New Bitmap(100, 100)
            Else
                Return _imgProductImage
            End If
        End Get
        Set(value As Image)
            _imgProductImage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProductImage"))
        End Set
    End Property
    <Bindable(True)>
    Public Property AccessoryKit As Boolean
        Get
            Return _ynIsAccessoryKit = YesNoType.Yes
        End Get
        Set(value As Boolean)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AccessoryKit"))
        End Set
    End Property


    <Bindable(True)>
    Public Property ProductSearchString As String
        Get
            Return _sProductSearchString
        End Get
        Set(value As String)
            _sProductSearchString = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProductSearchString"))
        End Set
    End Property


    ''' <summary>
    ''' These auto-properties raise no PropertyChanged, so changing them does not notify bound
    ''' controls.
    ''' </summary>
    Public Property ProductGroupID As Long
    Public Property ProductStyleID As Long
    Public Property Param_UOMID As Long
    Public Property Sales_UOMID As Long
    Public Property TaxRateID As Long
    Public Property NonInventoryItem As YesNoType
    ''' <summary>
    ''' New entries default to being added automatically.
    ''' </summary>
    Public Property AutoAddProduct As Boolean = True
    ''' <summary>
    ''' Both lists start empty rather than Nothing, so callers can add or loop without a null check.
    ''' </summary>
    Public Property KitProducts As New List(Of cls_POSKitProduct)
    Public Property ProductSearchResults As New List(Of cls_POSProductSearchResult)

    ''' <summary>
    ''' IsAccessoryKit holds the stored Yes/No value that the Boolean AccessoryKit getter reads
    ''' from.
    ''' </summary>
    Public Property IsAccessoryKit As YesNoType
        Get
            Return _ynIsAccessoryKit
        End Get
        Set(value As YesNoType)
            _ynIsAccessoryKit = value
            ' Runs after the field is stored, so the AccessoryKit notification fires when its
            ' getter already reflects the new value; for example, setting Yes raises AccessoryKit,
            ' which then reads True.
            AccessoryKit = value = YesNoType.Yes
        End Set
    End Property

End Class

''' <summary>
''' One row of a product search, with stock on hand kept as a whole number and the list price as a
''' Double.
''' </summary>
Public Class cls_POSProductSearchResult
    Public Property ID As Long
    Public Property Code As String
    Public Property Description As String
    Public Property SOH As Long
    Public Property Unit As String
    Public Property ListPrice As Double
End Class

''' <summary>
''' One component line of a kit, with its group, sequence, quantity and flags for receipt display
''' and whether it is mandatory.
''' </summary>
Public Class cls_POSKitProduct
    Public Property KitProductGroup As String
    Public Property ProductID As Long
    Public Property ProductCode As String
    Public Property ProductDescription As String
    Public Property Sequence As Long
    Public Property Qty As Long
    Public Property Used As Integer
    Public Property ShowOnReceipt As Boolean
    Public Property Mandatory As Boolean
End Class

<Sync.Table("POSParkedSalesOrder", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_POSParkedSalesOrder
    Inherits Sync
    ''' <summary>
    ''' The local identity is excluded from sync; the employee and sales order keys below are
    ''' matched through GUID lookup on the Employee and SalesOrder tables.
    ''' </summary>
    <Sync.Field(Sync:=False)>
    Public ID As Integer

    <Sync.Field(Sync:=True)>
    Public MachineName As String = ""

    <Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Employee", GUIDLookup:=True, GUIDLookupTable:="Employee")>
    Public EmployeeID As Integer

    ''' <summary>
    ''' The name and number fields carry Sync:=False, so they travel only with the local object and
    ''' not with the synced record.
    ''' </summary>
    <Sync.Field(Sync:=False)>
    Public EmployeeName As String = ""

    <Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_SalesOrder", GUIDLookup:=True, GUIDLookupTable:="SalesOrder")>
    Public SalesOrderID As Integer

    <Sync.Field(Sync:=False)>
    Public SalesOrderNo As String = ""

    <Sync.Field(Sync:=True)>
    Public ParkedDateTime As Date

End Class

Public Class cls_POSOrderPayment

    Public ReceiptDate As Date
    Public CustomerID As Long
    Public BankAccountID As Long
    Public PaymentMethodID As Long
    Public CreditCardTypeID As Long
    Public VoucherID As Long
    Public EmployeeID As Long
    Public TenderType As Integer
    Public TotalAmount As Decimal
    Public UnallocatedCash As Decimal
    Public ChangeGiven As Decimal
    Public BatchReferenceNo As String = ""
    Public PaymentReference As String = ""
    Public AfterpayOrderNo As String = ""
    ''' <summary>
    ''' Declared as a one-element array, but the constructor replaces it, so a new payment starts
    ''' with zero receipt lines.
    ''' </summary>
    Public Details(0) As cls_FMS_CashReceiptsLines

    'Added manually for Report Purpose
    Public _PaymentDescription As String = ""

    Public Sub New()
        Details = New cls_FMS_CashReceiptsLines() {}
    End Sub

End Class
''' <summary>
''' Payment summary row whose amount is kept as a Decimal but exposed as formatted text.
''' </summary>
Public Class cls_POSOrderPaymentSummary

    Private _decPaymentAmount As Decimal
    Private _ReceiptDate As Date
    Private _PaymentType As String
    Public Property ReceiptDate As Date
        Get
            Return _ReceiptDate
        End Get
        Set(value As Date)
            _ReceiptDate = value
        End Set
    End Property

    Public Property PaymentType As String
        Get
            Return _PaymentType
        End Get
        Set(value As String)
            _PaymentType = value
        End Set
    End Property

    Public Property PaymentAmount As String
        Get
            ' Formats the stored Decimal through gcmlFunction.FormatCurrency, so the text the
            ' setter receives back may carry currency symbols and separators.
            Return gcmlFunction.FormatCurrency(_decPaymentAmount, 2, 2)
        End Get
        Set(value As String)
            ' Currency text such as the getter's own output is parsed with the current culture.
            ' Text that does not parse falls back to Val, so non-numeric text gives 0.
            If Not Decimal.TryParse(value, Globalization.NumberStyles.Currency, Globalization.CultureInfo.CurrentCulture, _decPaymentAmount) Then
                ' Val reads only the leading numeric characters, so "12abc" stores 12.
                _decPaymentAmount = Val(value)
            End If
        End Set
    End Property

End Class


''' <summary>
''' POS product record that links a product to a POS group and adds a name, a description and an SQL
''' filter.
''' </summary>
<Sync.Table("POSProduct", IsSync:=True, SyncType:="icsSync.cls_Sync")>
<cls_POSAttribute.Table("POSProduct")>
Public Class cls_POSProduct
    Inherits cls_POSAttributeBase

    ''' <summary>
    ''' The group and screen IDs are not synced; _POSGroupID is read only when a new record is
    ''' inserted, to create the group link.
    ''' </summary>
    <Sync.Field(Sync:=False)>
    Public _POSGroupID As Long
    <Sync.Field(Sync:=False)>
    Public _POSScreenID As Long

    Private _lProductID As Long
    Private _typProduct As cls_Product
    Private _sName As String = ""
    Private _sDescription As String = ""
    Private _sSQLFilter As String = ""

    ''' <summary>
    ''' Shadows the base property only to attach Sync:=False; reads and writes go straight to
    ''' MyBase.
    ''' </summary>
    <Sync.Field(Sync:=False)>
    Public Overloads Property ReferenceTypeID() As Long
        Get
            Return MyBase.ReferenceTypeID
        End Get
        Set(value As Long)
            MyBase.ReferenceTypeID = value

        End Set
    End Property

    ''' <summary>
    ''' Holds the product object loaded by GetProduct; the synced key is ProductID below.
    ''' </summary>
    <Sync.Field(Sync:=False)>
    Public Property Product As cls_Product
        Get
            Return _typProduct
        End Get
        Set(value As cls_Product)
            _typProduct = value
        End Set
    End Property

    ''' <summary>
    ''' The product key is synced and mapped through GUID lookup on the Product table.
    ''' </summary>
    <Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public Property ProductID As Long
        Get
            Return _lProductID
        End Get
        Set(value As Long)
            _lProductID = value
        End Set
    End Property

    <Sync.Field(Sync:=True)>
    Public Property Name As String
        Get
            Return _sName
        End Get
        Set(value As String)
            _sName = value
        End Set
    End Property

    <Sync.Field(Sync:=True)>
    Public Property Description As String
        Get
            Return _sDescription
        End Get
        Set(value As String)
            _sDescription = value
        End Set
    End Property

    <Sync.Field(Sync:=True)>
    Public Property SQLFilter As String
        Get
            Return _sSQLFilter
        End Get
        Set(value As String)
            _sSQLFilter = value
        End Set
    End Property

    Public Sub New()
        ' Do nothing
    End Sub

    Public Sub New(typConnection As clsConnectionVars)
        ' Pass through the connection object
        MyBase.New(typConnection)
    End Sub

    ''' <summary>
    ''' Inserts when ID is 0 and updates otherwise; for an insert the identity must be read right
    ''' after InsertPOSProduct, because the group link built next needs that new ID as its
    ''' POSProductID.
    ''' </summary>
    Public Sub SaveObject()
        ' Any failure, from the insert, the update or the group link, is passed up to the caller.
        Try

            ' If the ID is 0 then this is a new record
            If ID = 0 Then

                ' Insert a record
                clsPOSProduct.InsertPOSProduct(Me, typConnection)

                ' Get the primary key and save to the structure
                ID = typConnection.dbcConnector.Identity

                ' Create a new POS Group relationship
                clsPOSProductGroup.InsertPOSProductGroup(New cls_POSProductGroup(typConnection) With {.POSGroupID = _POSGroupID,
                                                                                                      .POSProductID = ID}, typConnection)

            Else

                ' Update an existing record
                clsPOSProduct.UpdatePOSProduct(Me, typConnection)

            End If

        Catch ex As Exception

            ' Re-throw the error to be handled by the calling code
            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' IDs of 0 or below do nothing; for a stored record, the product row is deleted and then every
    ''' product-group link that refers to it.
    ''' </summary>
    Public Sub DeleteObject()
        Try

            'Entity already exists
            If ID > 0 Then

                ' Delete the record
                clsPOSProduct.DeletePOSProduct(Me, typConnection)
                Dim poslstProductScreen As New List(Of cls_POSProductGroup)
                ' Links are found by a WHERE clause on POSProductID and then removed one at a
                ' time.
                poslstProductScreen = clsPOSProductGroup.GetPOSProductGroups("WHERE POSProductID = " & ID, typConnection)
                For Each scrn In poslstProductScreen
                    clsPOSProductGroup.DeletePOSProductGroup(scrn, typConnection)
                Next scrn

            End If

        Catch ex As Exception

            ' Re-throw the error to be handled by the calling code
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Runs SaveObject first, so a new record already holds its identity ID when MyBase.Save runs.
    ''' </summary>
    Public Overloads Function Save()

        ' Save the object
        SaveObject()

        ' Save this object, its base as well as the related tables
        MyBase.Save()

    End Function

    ''' <summary>
    ''' The base delete runs before DeleteObject, and any error from DeleteObject reaches the
    ''' caller.
    ''' </summary>
    Public Overloads Function Delete()

        ' Delete the base object first
        MyBase.Delete()

        ' Delete this object
        DeleteObject()

    End Function

    Public Function GetProduct() As cls_Product
        ' Reloads the product by ProductID on every call and caches it in the same field the
        ' Product property returns.
        _typProduct = clsProduct.GetProduct(typConnection, ProductID, True, False)
        Return _typProduct
    End Function

End Class

''' <summary>
''' Link row between a POS group and a POS product; only the two keys are synced, each through GUID
''' lookup on its own table.
''' </summary>
<Sync.Table("POSProductGroup", IsSync:=True, SyncType:="icsSync.cls_Sync")>
<cls_POSAttribute.Table("POSProductGroup")>
Public Class cls_POSProductGroup
    Inherits cls_POSAttributeBase

    ' Member Variables
    ' Non-Foreign Keys

    ' List
    <Sync.Field(Sync:=False)>
    Public Name As String = ""

    <Sync.Field(Sync:=False)>
    Public Description As String = ""

    ' Dropdown
    <Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_POSGroup", GUIDLookup:=True, GUIDLookupTable:="POSGroup")>
    Public POSGroupID As Long


    ' Linked POS Product
    Private _lPOSProductID As Long

    ''' <summary>
    ''' The linked product object is local only and is not synced; the synced link is POSProductID.
    ''' </summary>
    Private _POSProduct As cls_POSProduct
    <Sync.Field(Sync:=False)>
    Public Property POSProduct As cls_POSProduct
        Get
            Return _POSProduct
        End Get
        Set(value As cls_POSProduct)
            _POSProduct = value
        End Set
    End Property


    <Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_POSProduct", GUIDLookup:=True, GUIDLookupTable:="POSProduct")>
    Public Property POSProductID As Long
        Get
            Return _lPOSProductID
        End Get
        Set(value As Long)
            _lPOSProductID = value
        End Set
    End Property

    Public Sub New()
        ' Do nothing
    End Sub

    Public Sub New(typConnection As clsConnectionVars)
        ' Pass through the connection object
        MyBase.New(typConnection)
    End Sub

    ''' <summary>
    ''' Same insert-or-update rule as cls_POSProduct, reading the identity immediately after the
    ''' insert so ID holds the new key, but with no try block; any error goes straight to the
    ''' caller.
    ''' </summary>
    Public Sub SaveObject()
        ' If the ID is 0 then this is a new record
        If ID = 0 Then

            ' Insert a record
            clsPOSProductGroup.InsertPOSProductGroup(Me, typConnection)

            ' Get the primary key and save to the structure
            ID = typConnection.dbcConnector.Identity

        Else

            ' Update an existing record
            clsPOSProductGroup.UpdatePOSProductGroup(Me, typConnection)

        End If
    End Sub
End Class
