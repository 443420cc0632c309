''' <summary>
''' Holds a standing journal template with its lines, distributions and task schedule. It implements
''' ICloneable, so Clone returns an Object that has to be cast back to this type.
''' </summary>
Public Class cls_FMS_StandingJNLHeader
    Implements ICloneable

    Public ID As Long
    Public StandingJNLCode As String = ""
    Public JournalTypeID As Long
    Public JournalDescription As String = ""
    Public Amount As Double
    Public LastUsedDate As Date
    Public LastUpDated As Date
    Public UpdatedByID As Long
    Public DateCreated As Date
    Public CreatedByID As Long
    Public Active As Integer

    Public StandingJNLDetail As cls_FMS_StandingJNLDetail()

    Public _DistributionDetail As cls_FMS_DistributionDetail()
    Public _TaskSchedule As cls_TaskSchedule 'Task Schedule actually stores a link to the table that stores it

    'Object Cloning
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim typClone As cls_FMS_StandingJNLHeader = New cls_FMS_StandingJNLHeader()

        Try
            ' MemberwiseClone copies the value and String fields, but the arrays and the schedule
            ' still point at the source's until they are replaced below.
            typClone = MemberwiseClone()
            With typClone
                If Not IsNothing(StandingJNLDetail) Then
                    ' Array.Clone gives the copy its own array, so replacing an entry in one array
                    ' leaves the other unchanged.
                    .StandingJNLDetail = CType(StandingJNLDetail.Clone(), cls_FMS_StandingJNLDetail())
                End If

                If Not IsNothing(_DistributionDetail) Then
                    ._DistributionDetail = CType(_DistributionDetail.Clone(), cls_FMS_DistributionDetail())
                End If

                ' Any of these fields left Nothing in the source stays Nothing in the copy.
                If Not IsNothing(_TaskSchedule) Then
                    ._TaskSchedule = CType(_TaskSchedule.Clone(), cls_TaskSchedule)
                End If
            End With

        Catch ex As Exception

        End Try

        Return typClone
    End Function
End Class
