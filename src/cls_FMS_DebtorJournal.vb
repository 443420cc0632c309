' Declares two entity classes derived from cls_Sync: a debtor journal and its distribution lines.
' The Table attribute names each class's table. The Field attributes mark which fields sync, and
' for foreign keys they name a dependant class and the table for a GUID lookup. IDs and the
' special fields are marked Sync:=False. The journal's Clone copies the distributions array
' element by element using the distribution's own Clone. Both Clones report errors to the
' connection handler and then return Nothing.
Imports icsSync

<cls_Sync.Table("FMS_DebtorJournal", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_DebtorJournal
    Inherits cls_Sync

    ' Primary key
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    ' Table Fields
    <cls_Sync.Field(Sync:=True)>
    Public JournalNo As String = ""

    ''' <summary>
    ''' The foreign keys here and below carry GUIDLookup settings. The three that point at PARAM
    ''' (ReasonID, StatusID and CurrencyID) are told apart only by their DependantClass value.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_InvoiceHeader", GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceHeader")>
    Public InvoiceID As Long

    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DEBTOR_JOURNAL_REASON")>
    Public ReasonID As Long

    <cls_Sync.Field(Sync:=True)>
    Public JournalUpdated As Integer

    <cls_Sync.Field(Sync:=True)>
    Public IsDistributed As Integer

    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")>
    Public DebtorID As Long

    <cls_Sync.Field(Sync:=True)>
    Public Amount As Double

    <cls_Sync.Field(Sync:=True)>
    Public JournalDate As DateTime

    <cls_Sync.Field(Sync:=True)>
    Public DueDate As DateTime

    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Calendar", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Calendar")>
    Public GLPeriodID As Long

    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.JOURNAL_STATUS")>
    Public StatusID As Long

    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CURRENCY_TYPE")>
    Public CurrencyID As Long

    <cls_Sync.Field(Sync:=True)>
    Public ExchangeRate As Double

    ' Special Fields
    <cls_Sync.Field(Sync:=False)>
    Public JournalDistributions() As cls_FMS_DebtorJournalDist

    ''' <summary>
    ''' Each journal gets its own new cls_Debtor at construction, and it is left out of sync. Clone
    ''' does not copy it, so a clone and its original share the same cls_Debtor object.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public _Debtor As New cls_Debtor

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorJournal
        Dim ocClone As New cls_FMS_DebtorJournal

        Try
            ' MemberwiseClone copies the array reference, so without the block below the clone
            ' would share its distributions array with the original.
            ocClone = MyBase.MemberwiseClone()

            With ocClone
                If IsNothing(JournalDistributions) = False Then
                    ' Array.Clone gives a new array, and each distribution object in it is then
                    ' cloned, so editing an element through the clone leaves the original as it was.
                    .JournalDistributions = DirectCast(JournalDistributions.Clone, cls_FMS_DebtorJournalDist())
                    For i As Integer = 0 To .JournalDistributions.Length - 1
                        ' Nothing elements stay Nothing. An element whose own Clone fails comes
                        ' back as Nothing.
                        If IsNothing(.JournalDistributions(i)) = False Then .JournalDistributions(i) = .JournalDistributions(i).Clone(typConnection)
                    Next
                End If
            End With

            Return ocClone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
End Class

''' <summary>
''' One distribution line of a debtor journal. DebtorJournalID links it to its parent.
''' </summary>
<cls_Sync.Table("FMS_DebtorJournalDist", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_DebtorJournalDist
    Inherits cls_Sync

    ' Primary key
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    ' Table Fields
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_DebtorJournal", GUIDLookup:=True, GUIDLookupTable:="FMS_DebtorJournal")>
    Public DebtorJournalID As Long

    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Account", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Account")>
    Public GL_AccountID As Long

    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Location", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Location")>
    Public GL_LocationID As Long

    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Amount As Double

    <cls_Sync.Field(Sync:=True)>
    Public ForeignAmount As Double

    <cls_Sync.Field(Sync:=True)>
    Public CurrencyID As Long

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorJournalDist
        Dim ocClone As New cls_FMS_DebtorJournalDist

        Try
            ' This class's own fields are all values or strings, so the shallow copy can be
            ' changed without affecting the original.
            ocClone = MyBase.MemberwiseClone()
            Return ocClone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
End Class
