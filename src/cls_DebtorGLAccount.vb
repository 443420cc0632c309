' Declares two record classes derived from cls_Sync, each mapped to a database table by its Table
' attribute. Field attributes set Sync for each member, and for foreign keys they also name a
' dependant class and a GUID lookup table. ID and every underscore-prefixed member carry
' Sync:=False.
Imports icsSync
Imports icsSync.cls_Sync

<Serializable(), Table("DebtorGLAccount", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_DebtorGLAccount : Inherits cls_Sync

    ''' <summary>
    ''' Read from the row by clsDebtorGLAccount and used as the key of its UPDATE, but left out of
    ''' its INSERT.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public DebtorID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Account", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Account")> Public GLAccountID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Location", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Location")> Public GLLocationID As Long
    ''' <summary>
    ''' Display text filled only by the DataSet overload of Populate_DebtorGLAccount from the joined
    ''' account and location columns; it starts as an empty string so it is never Nothing.
    ''' </summary>
    <Field(Sync:=False)> Public _GLAccount As String = ""
    <Field(Sync:=False)> Public _GLAccountName As String = ""
    <Field(Sync:=False)> Public _GLLocation As String = ""
    <Field(Sync:=False)> Public _GLLocationName As String = ""

    'When making any changes here don't forget to update clsDebtorCommsDetails.vb

End Class


<Serializable(), Table("DebtorCommsDetails", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_DebtorCommsDetails : Inherits cls_Sync

    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public DebtorID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.EXPORT_MAILING_TYPE")> Public ExportMailingTypeID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.INVOICE_METHOD")> Public DeliveryMethodID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.EMAIL_TYPE")> Public EmailTypeID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.EMAIL_ATTACH_FILE_TYPE")> Public AttachFileFormatTypeID As Long
    <Field(Sync:=False)> Public _IsDeleted As Boolean
    <Field(Sync:=False)> Public _SQL_DebtorID As String = ""
    <Field(Sync:=False)> Public _SQL_DeliveryMethodID As String = ""
    <Field(Sync:=False)> Public _SQL_EmailTypeID As String = ""

    ''' <summary>
    ''' Returns a shallow copy made by MemberwiseClone, so value fields and string references are
    ''' copied as they stand; if cloning throws, the blank instance constructed above is returned
    ''' instead.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_DebtorCommsDetails

        Dim typDebtorCommsDetail As New cls_DebtorCommsDetails

        Try
            typDebtorCommsDetail = MemberwiseClone()

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorCommsDetail

    End Function

End Class
