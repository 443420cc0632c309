' Defines two synchronised record types for a prompt payment: distribution rows carrying GL
' location, GL account and amount, and payment lines carrying invoice, GST and category details.
' Each row points to its parent FMS_PromptPayment record through PromptPaymentID. Attributes on
' each class name its table. Attributes on each field say whether it takes part in synchronisation
' and, for ID references, which table GUID lookup uses. Each class offers a Clone that copies the
' row field by field.
Imports DBConnector

''' <summary>
''' Holds details of Prompt Payment SFI
''' </summary>
<icsSync.cls_Sync.Table("FMS_PromptPaymentDist", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_PromptPaymentDist
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' Sync:=False leaves the row's own ID out of synchronisation, while the references below are
    ''' flagged for GUID lookup in the tables named.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> _
    Public ID As Long

    ''' <summary>
    ''' Links the distribution row to its parent prompt payment; DependantClass names the class this
    ''' field depends on.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_PromptPayment", _
        GUIDLookup:=True, GUIDLookupTable:="FMS_PromptPayment")> _
    Public PromptPaymentID As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Location", _
        GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Location")> _
    Public GL_LocationID As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Account", _
        GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Account")> _
    Public GL_AccountID As Long

    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Description As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Amount As Double

    ''' <summary>
    ''' Shadows hides the base Clone, so a call through a cls_Sync-typed reference reaches the base
    ''' method instead. If copying throws, the error is reported and the empty instance created
    ''' first is returned.
    ''' </summary>
    Public Shadows Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_PromptPaymentDist

        Clone = New cls_FMS_PromptPaymentDist

        Try
            ' MemberwiseClone makes a shallow copy of every field, including inherited ones.
            Clone = MyBase.MemberwiseClone
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class

<icsSync.cls_Sync.Table("FMS_PromptPaymentLine", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_PromptPaymentLine
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)> _
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Reference As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Description As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Amount As Double

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_PromptPayment", _
        GUIDLookup:=True, GUIDLookupTable:="FMS_PromptPayment")> _
    Public PromptPaymentID As Long

    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public InvoiceDate As Date

    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public GSTAmount As Decimal

    ''' <summary>
    ''' BASCategoryID and CategoryID both look up in PARAM and are told apart only by their
    ''' DependantClass parameter type.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BAS_CATEGORY")> _
    Public BASCategoryID As Long

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.POS_PAYOUT_CATEGORY")> _
    Public CategoryID As Long

    ''' <summary>
    ''' Follows the same pattern as the distribution Clone: a blank instance comes back if the copy
    ''' fails.
    ''' </summary>
    Public Shadows Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_PromptPaymentLine

        Clone = New cls_FMS_PromptPaymentLine

        Try
            Clone = MyBase.MemberwiseClone
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
