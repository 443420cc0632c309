''' <summary>
''' Serializable record of one telephone number, bound by the icsSync attributes to the Telephone
''' table and synchronised through its icsSync.cls_Sync base. Fields marked Sync:=True are the
''' stored columns, while those marked Sync:=False, including the underscore fields and the
''' properties, hold display or working values. TelephoneAndDesc joins the number with the type
''' description, and Clone copies the whole record.
''' </summary>
<Serializable()>
<icsSync.cls_Sync.Table("Telephone", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Telephone
	Inherits icsSync.cls_Sync
	<icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
	''' <summary>
	''' The type ID is resolved through a GUID lookup in the PARAM table using the
	''' Param.TELEPHONE_TYPE class.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TELEPHONE_TYPE")> Public TelephoneTypeID As Long
	''' <summary>
	''' ReferenceID names ReferenceType as its lookup field, so the kind of owner it points to is
	''' read from ReferenceType.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True, LookUpFieldName:="ReferenceType")> Public ReferenceID As Long
	<icsSync.cls_Sync.Field(Sync:=True, LookupTableName:="Param.REFERENCE_TYPE", LookupTableFieldName:="NumField1", LookupReferenceTableFieldName:="NumField2")> Public ReferenceType As ReferenceType
	<icsSync.cls_Sync.Field(Sync:=True)> Public TelephoneNo As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public IsDefault As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public Description As String = ""

#Region "Not Databased Properties"
	<icsSync.cls_Sync.Field(Sync:=False)> Public _TelephoneAndDesc As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _SQL_ReferenceID As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _TelephoneTypeCode As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _TelephoneTypeDesc As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _IsDeleted As Boolean

#End Region

    <icsSync.cls_Sync.Field(Sync:=False)> Public ReadOnly Property TelephoneAndDesc As String
        Get
            ' A type ID below 1, such as 0, gives the bare number; with a type set and a
            ' description of Home, number 123 shows as 123 - Home. _TelephoneTypeDesc is only read
            ' here, so it must be filled beforehand.
            If TelephoneTypeID < 1 Then
                _TelephoneAndDesc = TelephoneNo
            Else
                _TelephoneAndDesc = TelephoneNo & " - " & _TelephoneTypeDesc
            End If
            Return _TelephoneAndDesc
        End Get
    End Property

	<icsSync.cls_Sync.Field(Sync:=False)> Public ReadOnly Property TelephoneNumber As String
		Get
			Return TelephoneNo
		End Get
	End Property

	<icsSync.cls_Sync.Field(Sync:=False)> Public Property TeleTypeID As Long
		Get
			Return TelephoneTypeID
		End Get
		Set(ByVal value As Long)
			TelephoneTypeID = value
		End Set
	End Property

	''' <summary>
	''' MemberwiseClone makes a shallow field-by-field copy; if it throws, the error is reported and
	''' a new empty cls_Telephone is returned.
	''' </summary>
	Public Function Clone(typConnection As clsConnectionVars) As cls_Telephone
		Dim typtReturn As New cls_Telephone
		Try
			typtReturn = MemberwiseClone()
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typtReturn
	End Function

End Class
