''' <summary>
''' One row of the customer lookup grid: debtor number, name, postcode and suburb, plus a row ID.
''' </summary>
Public Class cls_POSDebtor_Grid
    ''' <summary>
    ''' Holds 0 until set, since Long fields default to zero.
    ''' </summary>
    Private _ID As Long
    ''' <summary>
    ''' These string fields stay Nothing until assigned, and the getters return them unchanged, so
    ''' callers must allow for Nothing.
    ''' </summary>
    Private _DebtorNo As String
    Private _DebtorName As String
    Private _Postcode As String
    Private _Suburb As String

    ''' <summary>
    ''' Browsable(False) keeps ID out of property lists and out of the columns a data-bound grid
    ''' generates automatically, so each row keeps its identifier without showing it.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
        End Set
    End Property

    Public Property DebtorNo() As String
        Get
            Return _DebtorNo
        End Get
        Set(ByVal value As String)
            _DebtorNo = value
        End Set
    End Property


    Public Property DebtorName() As String
        Get
            Return _DebtorName
        End Get
        Set(ByVal value As String)
            _DebtorName = value
        End Set
    End Property


    Public Property Postcode() As String
        Get
            Return _Postcode
        End Get
        Set(ByVal value As String)
            _Postcode = value
        End Set
    End Property
    Public Property Suburb() As String
        Get
            Return _Suburb
        End Get
        Set(ByVal value As String)
            _Suburb = value
        End Set
    End Property

End Class
