' Holds a creditor's communication settings as a sync-enabled record, whose field attributes mark
' which values take part in synchronisation and which lookup table each ID resolves against.
Option Explicit On

Imports icsSync
Imports icsSync.cls_Sync

''' <summary>
''' Maps the class to the CreditorCommsDetails table and flags it for sync through cls_Sync.
''' </summary>
<Table("CreditorCommsDetails", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_CreditorCommsDetails
    Inherits cls_Sync

    Public Sub New()

        MyBase.New()

    End Sub

    ''' <summary>
    ''' The local ID is excluded from sync; each synced ID field names its dependant class or
    ''' parameter group and the table for its GUID lookup.
    ''' </summary>
    <Field(Sync:=False)>
    Public ID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_Creditor", GUIDLookup:=True, GUIDLookupTable:="Creditor")>
    Public CreditorID As Long

    <Field(Sync:=True, DependantClass:="Param.EXPORT_MAILING_TYPE", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public ExportMailingTypeID As Long

    <Field(Sync:=True, DependantClass:="Param.DELIVERY_METHOD", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public DeliveryMethodID As Long

    <Field(Sync:=True, DependantClass:="Param.EMAIL_TYPE", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public EmailTypeID As Long

    <Field(Sync:=True, DependantClass:="Param.EMAIL_ATTACH_FILE_TYPE", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public AttachFileFormatTypeID As Long

    <Field(Sync:=True, DependantClass:="Param.TELEPHONE_TYPE", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public TelephoneTypeID As Long = 0

    ''' <summary>
    ''' The fax type draws on the same TELEPHONE_TYPE parameter group as the telephone type.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="Param.TELEPHONE_TYPE", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public FaxTypeID As Long = 0

    ''' <summary>
    ''' Underscore-prefixed fields are working state that the attributes exclude from sync.
    ''' </summary>
    <Field(Sync:=False)>
    Public _IsDeleted As Boolean

    <Field(Sync:=False)>
    Public _SQL_CreditorID As String = ""

    ''' <summary>
    ''' Returns a shallow member-wise copy, including fields inherited from cls_Sync; on error, the
    ''' fresh default instance created first is returned instead.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_CreditorCommsDetails

        Clone = New cls_CreditorCommsDetails

        Try

            Clone = DirectCast(Me.MemberwiseClone, cls_CreditorCommsDetails)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
