''' <summary>
''' Holds a journal header with its line and distribution arrays, and Clone produces a copy whose
''' arrays, and the objects in them, are separate from the source's. That separation matters to
''' callers such as clsPayroll_BAS.SaveManualBAS, which negates line amounts in the journal passed
''' to it.
''' </summary>
Public Class cls_FMS_JournalHeader
    'Main user input information.
    Public ID As Long
    Public JournalNo As String = ""
    Public FolioNo As String = ""
    Public JournalTypeID As Long
    Public JournalReference As String = ""
    Public ReverseJournalReferenceID As Long
    Public JournalDescription As String = ""
    Public ReviewProcessStatusID As Long
    Public Amount As Double
    Public GL_PeriodID As Long
    Public JournalDate As Date
    Public CreatedDate As Date
    Public CreatedByID As Long
    Public ApprovedDate As Date
    Public ApprovedByID As Long
    Public PostedDate As Date
    Public PostedByID As Long
    Public LastUpdateDate As Date
    Public LastUpdateByID As Long
    Public BatchNo As String = ""
    Public Active As DBConnector.YesNoType
    Public IsBankRec As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public SalePurchaseFlag As Integer
    Public TaxInclusiveFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public TaxAmount As Double
    Public TaxOverrideFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public DocumentPeriodID As Long
    Public ForwardDatedDocsFlag As DBConnector.YesNoType = DBConnector.YesNoType.No

    ''' <summary>
    ''' May be Nothing; Clone copies it only when it is set, and entries that are Nothing stay
    ''' Nothing in the copy.
    ''' </summary>
    Public JournalDetail As cls_FMS_JournalDetail()
    Public _DistributionDetail As cls_FMS_DistributionDetail()


    Public _IsEOYJournal As Boolean 'This is not a database property

    'Object Cloning
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader
        ' Returned only if MemberwiseClone throws, after the error has been reported.
        Clone = New cls_FMS_JournalHeader()

        Try
            ' MemberwiseClone copies value fields and strings directly but leaves both arrays
            ' pointing at the source's until they are replaced below.
            Clone = MemberwiseClone()
            With Clone
                If Not IsNothing(JournalDetail) Then
                    ' Array.Clone copies only the references, so each detail object is then
                    ' cloned too. Changing a line's Amount in the copy leaves the original alone.
                    .JournalDetail = CType(JournalDetail.Clone(), cls_FMS_JournalDetail())
                    For i As Integer = 0 To .JournalDetail.Length - 1
                        If Not IsNothing(.JournalDetail(i)) Then .JournalDetail(i) = .JournalDetail(i).Clone(typConnection)
                    Next
                End If

                ' Distribution lines get the same array copy and per-item copy, through that
                ' class's own Clone(typConnection).
                If Not IsNothing(_DistributionDetail) Then
                    ._DistributionDetail = CType(_DistributionDetail.Clone(), cls_FMS_DistributionDetail())
                    For i As Integer = 0 To ._DistributionDetail.Length - 1
                        If Not IsNothing(._DistributionDetail(i)) Then ._DistributionDetail(i) = ._DistributionDetail(i).Clone(typConnection)
                    Next
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
