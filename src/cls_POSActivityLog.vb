' Holds one POS activity log record as a cls_Sync subclass. Its class attribute names the
' POSActivityLog table and sets IsSync to True. Each property's Field attribute records whether it
' syncs and, for foreign keys, the dependant class and GUID lookup table. ID is the only property
' marked Sync:=False. Only Notes raises PropertyChanged, so binding is notified of changes to
' Notes and nothing else.
Imports System.ComponentModel
Imports icsSync

<cls_Sync.Table("POSActivityLog", IsSync:=True, SyncType:="DBStructure.cls_Sync")>
Public Class cls_POSActivityLog
	Inherits cls_Sync
	Implements INotifyPropertyChanged

	Private _lID As Int64
	Private _lEmployeeID As Int64
	Private _lTillRegisterID As Int64
	Private _ePOSActivityID As EnumPOSActivityLog
	Private _dteActivityTime As Date
	Private _lSalesOrderID As Int64
	Private _lReferenceTypeID As Int64
	Private _lReferenceID As Int64
	''' <summary>
	''' Starts as an empty string, so Notes reads as empty rather than Nothing until it is set.
	''' </summary>
	Private _sNotes As String = ""

	Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	<Bindable(True)>
	<Field(Sync:=True)>
	Public Property Notes As String
		Get
			Return _sNotes
		End Get
		Set(value As String)
			_sNotes = value
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Notes"))
		End Set
	End Property
	<Field(Sync:=False)>
	Public Property ID As Int64
		Get
			Return _lID
		End Get
		Set(value As Int64)
			_lID = value
		End Set
	End Property
	<Field(Sync:=True, DependantClass:="DBStructure.cls_Employee", GUIDLookup:=True, GUIDLookupTable:="Employee")>
	Public Property EmployeeID As Int64
		Get
			Return _lEmployeeID
		End Get
		Set(value As Int64)
			_lEmployeeID = value
		End Set
	End Property
	<Field(Sync:=True)>
	Public Property POSActivityID As EnumPOSActivityLog
		Get
			Return _ePOSActivityID
		End Get
		Set(value As EnumPOSActivityLog)
			_ePOSActivityID = value
		End Set
	End Property
	<Field(Sync:=True, DependantClass:="DBStructure.cls_TillRegister", GUIDLookup:=True, GUIDLookupTable:="TillRegister")>
	Public Property TillRegisterID As Int64
		Get
			Return _lTillRegisterID
		End Get
		Set(value As Int64)
			_lTillRegisterID = value
		End Set
	End Property
	<Field(Sync:=True)>
	Public Property ActivityTime As Date
		Get
			Return _dteActivityTime
		End Get
		Set(value As Date)
			_dteActivityTime = value
		End Set
	End Property
	<Field(Sync:=True, DependantClass:="DBStructure.cls_SalesOrder", GUIDLookup:=True, GUIDLookupTable:="SalesOrder")>
	Public Property SalesOrderID As Int64
		Get
			Return _lSalesOrderID
		End Get
		Set(value As Int64)
			_lSalesOrderID = value
		End Set
	End Property
	''' <summary>
	''' Its Field attribute names ReferenceTypeID as the lookup field, so this property is described
	''' together with ReferenceTypeID.
	''' </summary>
	<Field(Sync:=True, LookUpFieldName:="ReferenceTypeID")>
	Public Property ReferenceID As Int64
		Get
			Return _lReferenceID
		End Get
		Set(value As Int64)
			_lReferenceID = value
		End Set
	End Property
	''' <summary>
	''' Its lookup runs through the PARAM table and the Param.POS_ATTRIBUTE_REFERENCE class,
	''' matching ID against NumField2.
	''' </summary>
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.POS_ATTRIBUTE_REFERENCE", LookupTableName:="Param.POS_ATTRIBUTE_REFERENCE", LookupTableFieldName:="ID",
		LookupReferenceTableFieldName:="NumField2")>
	Public Property ReferenceTypeID As Int64
		Get
			Return _lReferenceTypeID
		End Get
		Set(value As Int64)
			_lReferenceTypeID = value
		End Set
	End Property
End Class
