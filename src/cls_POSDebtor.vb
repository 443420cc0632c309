' Holds a customer record for data binding, where each scalar setter stores its value and raises
' PropertyChanged with the property's name. Address and e-mail values live inside the _typAddress
' and _typEmail objects, while phone numbers are kept in plain strings alongside the cls_Telephone
' objects. The composite setters (Address, Email, HomePhone, MobilePhone) replace the held object
' and then push its values through the scalar setters, so bound controls are told about each
' field. Mobile numbers and the mobile search text are reduced to digits as they are set.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class cls_POSDebtor
    Implements INotifyPropertyChanged

    Private _lID As Int64
    Private _sDebtorNo As String = ""
    Private _sDebtorName As String = ""
    Private _sDebtorFirstName As String = ""
    Private _sDebtorSurname As String = ""
    ''' <summary>
    ''' Backs AddressLine, Suburb, PostCode, StateID and CountryID, which read and write this object
    ''' directly.
    ''' </summary>
    Private _typAddress As New cls_Address
    Private _typEmail As New cls_Email
    ''' <summary>
    ''' Kept apart from _typHomePhone; setting HomePhoneNo does not change
    ''' _typHomePhone.TelephoneNo.
    ''' </summary>
    Private _sHomePhone As String = ""
    Private _sMobilePhone As String = ""
    Private _lHomePhoneTypeID As Int64
    Private _typHomePhone As New cls_Telephone
    Private _lMobilePhoneTypeID As Int64
    Private _typMobilePhone As New cls_Telephone
    Private _sDebtorSearchString As String = ""
    Private _sEmailSearchString As String = ""
    Private _sMobileSearchString As String = ""

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' These plain properties raise no PropertyChanged, so bound controls are not refreshed when
    ''' they change.
    ''' </summary>
    Public Property AltCustomerGroupID As Long
    Public Property CustomGroupID As Long
    Public Property DeliveryRunID As Long
    Public Property FixedPricingDate As Date
    Public Property ParentID As Long
    Public Property PostalAddressID As Long
    Public Property PricingCodeID As Long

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
    Public Property DebtorNo As String
        Get
            Return _sDebtorNo
        End Get
        Set(value As String)
            _sDebtorNo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DebtorNo"))
        End Set
    End Property
    <Bindable(True)>
    Public Property DebtorName As String
        Get
            Return _sDebtorName
        End Get
        Set(value As String)
            _sDebtorName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DebtorName"))
        End Set
    End Property
    Public Property EmailAddress As String
        Get
            Return _typEmail.EmailAddress
        End Get
        Set(value As String)
            _typEmail.EmailAddress = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EmailAddress"))
        End Set
    End Property
    <Bindable(True)>
    Public Property HomePhoneNo As String
        Get
            Return _sHomePhone
        End Get
        Set(value As String)
            _sHomePhone = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HomePhoneNo"))
        End Set
    End Property
    <Bindable(True)>
    Public Property MobilePhoneNo As String
        Get
            Return _sMobilePhone
        End Get
        Set(value As String)
            ' Strips every non-digit, so "(04) 1234-5678" becomes "0412345678". A Nothing value
            ' makes Regex.Replace throw ArgumentNullException.
            Dim rx As New Regex("\D")
            _sMobilePhone = rx.Replace(value, "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MobilePhoneNo"))
        End Set
    End Property
    <Bindable(True)>
    Public Property AddressLine As String
        Get
            Return _typAddress.Address
        End Get
        Set(value As String)
            _typAddress.Address = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AddressLine"))
        End Set
    End Property
    <Bindable(True)>
    Public Property CountryID As Integer
        Get
            Return _typAddress.CountryID
        End Get
        Set(value As Integer)
            _typAddress.CountryID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CountryID"))
        End Set
    End Property
    <Bindable(True)>
    Public Property PostCode As String
        Get
            Return _typAddress.Postcode
        End Get
        Set(value As String)
            _typAddress.Postcode = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PostCode"))
        End Set
    End Property
    <Bindable(True)>
    Public Property StateID As Integer
        Get
            Return _typAddress.StateID
        End Get
        Set(value As Integer)
            _typAddress.StateID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StateID"))
        End Set
    End Property
    <Bindable(True)>
    Public Property Suburb As String
        Get
            Return _typAddress.Suburb
        End Get
        Set(value As String)
            _typAddress.Suburb = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Suburb"))
        End Set
    End Property

    <Bindable(True)>
    Public Property DebtorSearchString As String
        Get
            Return _sDebtorSearchString
        End Get
        Set(value As String)
            _sDebtorSearchString = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DebtorSearchString"))
        End Set
    End Property
    <Bindable(True)>
    Public Property EmailSearchString As String
        Get
            Return _sEmailSearchString
        End Get
        Set(value As String)
            _sEmailSearchString = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EmailSearchString"))
        End Set
    End Property
    <Bindable(True)>
    Public Property MobileSearchString As String
        Get
            Return _sMobileSearchString
        End Get
        Set(value As String)
            ' Same digits-only rule as MobilePhoneNo, so searches compare bare digits.
            Dim rx As New Regex("\D")
            _sMobileSearchString = rx.Replace(value, "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MobileSearchString"))
        End Set
    End Property

    Public Property Address As cls_Address
        Get
            Return _typAddress
        End Get
        Set(value As cls_Address)
            ' Unlike the other composite setters, Nothing is not replaced with a new object, so
            ' value must not be Nothing or the next line throws.
            _typAddress = value
            ' _typAddress already is value here, so these assignments write the same values back;
            ' their purpose is to raise PropertyChanged for each address field.
            Me.AddressLine = value.Address
            Me.Suburb = value.Suburb
            Me.PostCode = value.Postcode
            Me.StateID = value.StateID
            Me.CountryID = value.CountryID
        End Set
    End Property
    Public Property Email As cls_Email
        Get
            Return _typEmail
        End Get
        Set(value As cls_Email)
            ' Nothing is replaced by a fresh cls_Email, so the getter and EmailAddress always have
            ' an object to read.
            If value Is Nothing Then
                _typEmail = New cls_Email
            Else
                _typEmail = value
            End If
            ' Goes through EmailAddress so a PropertyChanged for that name is raised.
            Me.EmailAddress = _typEmail.EmailAddress
        End Set
    End Property
    Public Property HomePhone As cls_Telephone
        Get
            Return _typHomePhone
        End Get
        Set(value As cls_Telephone)
            If value Is Nothing Then
                _typHomePhone = New cls_Telephone
            Else
                _typHomePhone = value
            End If
            ' Copies the number into the separate HomePhoneNo string and raises its change event.
            Me.HomePhoneNo = _typHomePhone.TelephoneNo
        End Set
    End Property
    Public Property HomePhoneTypeID As Int64
        Get
            Return _lHomePhoneTypeID
        End Get
        Set(value As Int64)
            ' The Int64 converts to Boolean, so zero is ignored: setting 3 and then 0 leaves 3. No
            ' PropertyChanged is raised.
            If value Then _lHomePhoneTypeID = value
        End Set
    End Property
    Public Property MobilePhone As cls_Telephone
        Get
            Return _typMobilePhone
        End Get
        Set(value As cls_Telephone)
            If value Is Nothing Then
                _typMobilePhone = New cls_Telephone
            Else
                _typMobilePhone = value
            End If
            ' Goes through the digit filter of MobilePhoneNo, so _sMobilePhone can differ from
            ' _typMobilePhone.TelephoneNo when the latter holds spaces or symbols.
            Me.MobilePhoneNo = _typMobilePhone.TelephoneNo
        End Set
    End Property
    Public Property MobilePhoneTypeID As Int64
        Get
            Return _lMobilePhoneTypeID
        End Get
        Set(value As Long)
            ' Same zero-ignoring rule as HomePhoneTypeID.
            If value Then _lMobilePhoneTypeID = value
        End Set
    End Property
End Class
