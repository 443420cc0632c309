' Holds one cash receipt line belonging to a header through CashReceiptsHeaderID, with sync
' behaviour declared per field by cls_Sync attributes. DocRefID's meaning depends on DocRefTypeID,
' as its LookUpFieldName states. The underscore fields are flagged Sync:=False and carry working
' values such as balances, dates and document labels. Clone makes a field-by-field copy.
Imports CentralHandlerLibrary
Imports icsSync
Imports DBConnector

<cls_Sync.Table("FMS_CashReceiptsLines", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_CashReceiptsLines
    Inherits cls_Sync
    <Field(Sync:=False)> Public ID As Int64
    <Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_CashReceiptsHeader", GUIDLookup:=True, GUIDLookupTable:="FMS_CashReceiptsHeader")> Public CashReceiptsHeaderID As Int64 'FK
    ''' <summary>
    ''' The lookup attributes map this value through Param.DOCUMENT_REF_TYPE, matching on ID and
    ''' using NumField2 as the reference field.
    ''' </summary>
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DOCUMENT_REF_TYPE", LookupTableName:="Param.DOCUMENT_REF_TYPE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")> Public DocRefTypeID As Int64 'FK
    <Field(Sync:=True, LookUpFieldName:="DocRefTypeID")> Public DocRefID As Int64 'FK Dependant on DocRefTypeID
    <Field(Sync:=True)> Public AmountPaid As Decimal
    <Field(Sync:=True)> Public DiscountAllowed As Decimal
    <Field(Sync:=True)> Public WithholdingTaxAmount As Decimal
    <Field(Sync:=True)> Public Adjustments As Decimal
    <Field(Sync:=False)> Public _DebtorID As Int64
    <Field(Sync:=False)> Public _OriginalAmount As Decimal
    <Field(Sync:=False)> Public _OpeningBalance As Decimal
    <Field(Sync:=False)> Public _ClosingBalance As Decimal
    <Field(Sync:=False)> Public _OriginalDate As Date
    <Field(Sync:=False)> Public _DueDate As Date
    ''' <summary>
    ''' Has no initialiser, so it starts as Nothing, while the other string fields start as "".
    ''' </summary>
    <Field(Sync:=False)> Public _Reference As String
    <Field(Sync:=False)> Public _PrePaid As Integer
    <Field(Sync:=False)> Public _DebtorNo As String = ""
    <Field(Sync:=False)> Public _DocType As String = ""
    <Field(Sync:=False)> Public _DocumentNo As String = "" 'ADDED 20220117
    <Field(Sync:=False)> Public _DocumentDate As Date 'ADDED 20220117
    <Field(Sync:=False)> Public _ConsolidateInv As YesNoType = YesNoType.No
    <Field(Sync:=False)> Public _ServiceInv As YesNoType = YesNoType.No
    <Field(Sync:=False)> Public _OrigExchangeRate As Decimal

    ''' <summary>
    ''' MemberwiseClone copies every field. For the numeric, date and string fields, this means
    ''' changes to the copy do not affect the original. Any exception is reported rather than
    ''' thrown.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptsLines
        ' This instance is returned only if MemberwiseClone throws, because a successful clone
        ' replaces it.
        Dim typReturn As New cls_FMS_CashReceiptsLines
        Try
            typReturn = MemberwiseClone()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

End Class
