' Holds the data classes for bank accounts, bank reconciliation headers, their detail lines, and
' the extra data each detail line carries, each with a Clone method. cls_FMS_BankAccount inherits
' cls_Sync, and its attributes mark which fields take part in sync and which Long IDs are tied to
' a GUID lookup table and dependent class. Every Clone starts from MemberwiseClone. The
' reconciliation clone then copies its Details array and builds a separate RemovedLines list, and
' the detail clone copies its extra object. If a Clone throws before its copy is assigned,
' Err_Handler is called and the caller gets the default instance created at the start.
Imports CentralHandlerLibrary
Imports System.Linq
Imports DBConnector
Imports ICS_Enums
Imports icsSync
Imports ManageParameters

''' <summary>
''' Maps the class to the FMS_BankAccount table with sync enabled. clsBankAccount_ML separately
''' writes Code, Description, BSBNo, AccountNo, AccountName and Notes from this class into
''' per-language rows, using ID as BankAccountID.
''' </summary>
<cls_Sync.Table("FMS_BankAccount",
                   [IsSync]:=True,
                   [SyncType]:="icsSync.cls_Sync")>
Public Class cls_FMS_BankAccount
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' ID is marked as not synced, whereas the reference IDs below are marked with GUIDLookup and
    ''' the table or parameter set they point into.
    ''' </summary>
    <cls_Sync.Field([Sync]:=False)>
    Public ID As Long

    <cls_Sync.Field([Sync]:=True)>
    Public Code As String = ""

    <cls_Sync.Field([Sync]:=True)>
    Public Description As String = ""

    <cls_Sync.Field([Sync]:=True,
                       [GUIDLookup]:=True,
                       [GUIDLookupTable]:="PARAM",
                       [DependantClass]:="Param.FMS_BANK")>
    Public BankID As Long

    <cls_Sync.Field([Sync]:=True)>
    Public BSBNo As String = ""

    <cls_Sync.Field([Sync]:=True)>
    Public AccountNo As String = ""

    <cls_Sync.Field([Sync]:=True)>
    Public AccountName As String = ""

    <cls_Sync.Field([Sync]:=True)>
    Public ElecDepositNo As String = ""

    <cls_Sync.Field([Sync]:=True,
                    [GUIDLookup]:=True,
                    [GUIDLookupTable]:="PARAM",
                    [DependantClass]:="Param.CREDIT_CARD_TYPES")>
    Public CardTypeID As Long

    <cls_Sync.Field([Sync]:=True)>
    Public ExpDate As Date

    <cls_Sync.Field([Sync]:=True,
                       [DependantClass]:="DBStructure.cls_FMS_GL_Account",
                       [GUIDLookup]:=True,
                       [GUIDLookupTable]:="FMS_GL_Account")>
    Public GL_AccountID As Long

    <cls_Sync.Field([Sync]:=True,
                       [DependantClass]:="DBStructure.cls_FMS_GL_Location",
                       [GUIDLookup]:=True,
                       [GUIDLookupTable]:="FMS_GL_Location")>
    Public GL_LocationID As Long

    <cls_Sync.Field([Sync]:=True,
                       [DependantClass]:="DBStructure.cls_Creditor",
                       [GUIDLookup]:=True,
                       [GUIDLookupTable]:="Creditor")>
    Public CreditorID As Long

    <cls_Sync.Field([Sync]:=True)>
    Public Notes As String = ""

    <cls_Sync.Field([Sync]:=True)>
    Public LastUpdated As Date

    ''' <summary>
    ''' Defaults to Yes, so a newly constructed account counts as active unless set otherwise.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = YesNoType.Yes

    <cls_Sync.Field([Sync]:=True)>
    Public ChequeNumber As Long

    <cls_Sync.Field([Sync]:=True)>
    Public ChequeNoLength As Integer

    <cls_Sync.Field([Sync]:=True,
                    [GUIDLookup]:=True,
                    [GUIDLookupTable]:="PARAM",
                    [DependantClass]:="Param.CURRENCY_TYPE")>
    Public CurrencyID As Long

    ''' <summary>
    ''' The underscore-prefixed fields are marked Sync False, so their attributes exclude them from
    ''' sync even though they are public like the rest.
    ''' </summary>
    <cls_Sync.Field([Sync]:=False)>
    Public _CreditCardTypeName As String = ""

    <cls_Sync.Field([Sync]:=False)>
    Public _OrigCreditorID As Long

    <cls_Sync.Field([Sync]:=False)>
    Public _FMS_BANK As ManageParameters.cls_Param

    ''' <summary>
    ''' MemberwiseClone copies the value and string fields independently, but _FMS_BANK remains the
    ''' same cls_Param instance in both the original and the copy.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_BankAccount
        Dim typBankAccount = New cls_FMS_BankAccount
        Try

            ' Shallow copy
            typBankAccount = CType(Me.MemberwiseClone, cls_FMS_BankAccount)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typBankAccount
    End Function


End Class

#Region "Bank Reconciliation"

Public Class cls_FMS_BankReconciliation

    Public ID As Long
    Public FolioNo As String = ""
    Public ReconciliationNo As String = ""
    Public StatementNo As String = ""
    Public OpeningDate As Date
    Public StatementDate As Date
    Public OpeningBalance As Double
    Public ClosingBalance As Double
    Public BankAccountID As Long
    Public CreatedDate As Date
    Public CreatedByUserID As Long
    Public LastUpdated As Date
    Public LastUpdatedByUserID As Long
    Public StatusID As Long
    Public BankDeposits As Double
    Public BankWithdrawals As Double

    Public GLAccountID As Long

    ''' <summary>
    ''' Details can be Nothing, whereas RemovedLines always starts as an empty list.
    ''' </summary>
    Public Details() As cls_FMS_BankReconciliation_Detail
    Public RemovedLines As New List(Of cls_FMS_BankReconciliation_Detail)

    Public _IsCreditCard As Boolean

    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_BankReconciliation
        Dim typBankReconciliation = New cls_FMS_BankReconciliation
        Try

            ' Shallow copy
            typBankReconciliation = CType(Me.MemberwiseClone, cls_FMS_BankReconciliation)

            ' Then selectively deep copy the individual sub-objects as needed
            With typBankReconciliation

                ' Array Clone gives the copy its own array, so replacing entries in it leaves the
                ' original's array unchanged. The detail objects inside are still the same
                ' instances, so editing one detail shows in both.
                If IsNothing(Me.Details) = False Then .Details = CType(Me.Details.Clone, cls_FMS_BankReconciliation_Detail())

                'remove removedlines
                .RemovedLines = New List(Of cls_FMS_BankReconciliation_Detail)
                If Me.RemovedLines.Count > 0 Then
                    .RemovedLines.AddRange(Me.RemovedLines)
                End If


            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typBankReconciliation
    End Function

End Class

Public Class cls_FMS_BankReconciliation_Detail
    Public ID As Long
    Public BankReconciliationID As Long

    Public ReferenceID As Long
    Public ReferenceTypeID As Long
    Public StatementDate As Date

    Public _Reference As String
    ''' <summary>
    ''' Initialised on construction, so a new detail line always has an extra object unless a caller
    ''' assigns Nothing.
    ''' </summary>
    Public _ReconciliationExtra As New cls_FMS_ReconciliationExtra

    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_BankReconciliation_Detail
        Dim typBankReconciliationDetail = New cls_FMS_BankReconciliation_Detail
        Try

            ' Shallow copy
            typBankReconciliationDetail = CType(Me.MemberwiseClone, cls_FMS_BankReconciliation_Detail)

            ' Then selectively deep copy the individual sub-objects as needed
            With typBankReconciliationDetail
                ' Guards against a caller having assigned Nothing, since calling Clone on Nothing
                ' would throw and skip the rest of the copy.
                If IsNothing(Me._ReconciliationExtra) = False Then
                    ._ReconciliationExtra = Me._ReconciliationExtra.Clone(typConnection)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typBankReconciliationDetail
    End Function

End Class
#End Region

''' <summary>
''' Every field here is a value type or a String. Because strings are immutable, the MemberwiseClone
''' below already yields a copy that shares nothing mutable with the original.
''' </summary>
Public Class cls_FMS_ReconciliationExtra
    Public ID As Long
    Public BankAccountID As Long
    Public TypeID As Long
    Public TranDate As Date
    Public ReconciliatedFlag As Integer
    Public GLAccountID As Long
    Public GLLocationID As Long
    Public Amount As Double
    Public TaxAmount As Double
    Public TaxRate As Double
    Public Description As String = "" 'several types but only bank rec lines has description
    Public StatusID As Long
    Public GLPeriodID As Long = 0
    Public DocNumber As String = ""
    Public RefCode As String = ""
    Public RefName As String = ""
    Public ABN As String = ""
    Public CompBranch As String = ""
    Public BAS_CategoryID As Long
    Public BasGSTFreeAmount As Double
    Public BankReconciliationID As Long

    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_ReconciliationExtra
        Dim typReconciliationExtra = New cls_FMS_ReconciliationExtra
        Try

            ' Shallow copy
            typReconciliationExtra = CType(Me.MemberwiseClone, cls_FMS_ReconciliationExtra)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typReconciliationExtra
    End Function

End Class
