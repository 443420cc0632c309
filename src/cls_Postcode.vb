Option Strict On

Imports DBConnector
Imports icsSync

<cls_Sync.Table("Postcode", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Postcode
    Inherits cls_Sync
    Implements ICloneable, IEquatable(Of cls_Postcode)

#Region "Constructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

    ''' <summary>
    ''' System Generated Unique ID
    ''' </summary>
    ''' <value>Long</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=False)> Public ID As Int64

    ''' <summary>
    ''' Unique Postcode Identifier
    ''' </summary>
    ''' <value>String - 4 Characters</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=True)> Public Postcode As String = String.Empty

    ''' <summary>
    ''' Name of Suburb associated to the Postcode
    ''' </summary>
    ''' <value>String</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=True)> Public Suburb As String = String.Empty

    ''' <summary>
    ''' State Country associated to the Postcode
    ''' </summary>
    ''' <value>String</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=True)> Public State As String = String.Empty

    ''' <summary>
    ''' State ID (lookup to param table)
    ''' </summary>
    ''' <value>Long - Key</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.STATE")> Public StateID As Int64

    ''' <summary>
    ''' True or False determining whether the Postcode is active or not.
    ''' </summary>
    ''' <value>DBConnector YesNoType</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=True)> Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    ''' <summary>
    ''' Country (lookup to param table)
    ''' </summary>
    ''' <value>Long - Key</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.COUNTRY")> Public CountryID As Int64

    ''' <summary>
    ''' Postcode type (lookup to param table)
    ''' </summary>
    ''' <value>Long - Key</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.POSTCODE_TYPE")> Public PostcodeTypeID As Int64

    ' The following are not part of the table

    <cls_Sync.Field(Sync:=False)> Public _Physical As Boolean
    ''' <summary>
    ''' Populate_Postcode fills _Physical but not these three, so rows loaded through it leave
    ''' them at their defaults.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public _CountryCode As String
    <cls_Sync.Field(Sync:=False)> Public _CountryDesc As String
    <cls_Sync.Field(Sync:=False)> Public _PickupDeliveryAreaID As Int64

    Public Function Clone() As Object _
       Implements ICloneable.Clone
        ' MemberwiseClone gives a shallow copy. Every field declared in this class is a value
        ' type or an immutable string, so the copy shares no mutable state through them.
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Sync Version of Equals - tests equality of two Postcode syncs.
    ''' </summary>
    Public Overloads Function Equals(other As cls_Postcode) As Boolean _
    Implements IEquatable(Of cls_Postcode).Equals
        ' Check whether the compared object is null.
        If other Is Nothing Then Return False

        ' Only these five fields decide equality, while ID, StateID, CountryID and the
        ' underscore fields are ignored. Two records with different IDs but the same values
        ' therefore compare equal, and a Nothing string equals an empty one here.
        If other.Postcode = Postcode _
       AndAlso other.Suburb = Suburb _
       AndAlso other.State = State _
       AndAlso other.PostcodeTypeID = PostcodeTypeID _
       AndAlso other.Active = Active Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
