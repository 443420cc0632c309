' Caches the parameter rows of the SUPPORT_STATUS group in one shared DataView and maps each
' eSupportStatus value to the row whose Numfield1 holds that value. LoadData must run first,
' either through the constructor or directly: it fills the view, then calls GetStatus once per
' status to store each row ID in the shared lStatusID fields. GetStatus and GetStatusEnum both
' work by changing the RowFilter of that same shared view, translating between enum values and row
' IDs in both directions. Each of them leaves the view filtered or cleared for the next caller.
' Failures go to the connection's error handler instead of being thrown.
Imports ICS_Enums
Imports ManageParameters
Imports System.Reflection

Public Class clsSupport_StatusVariables
    ''' <summary>
    ''' Shared by all callers and Nothing until LoadData succeeds; every lookup rewrites its
    ''' RowFilter, so the rows it shows depend on the last call.
    ''' </summary>
    Private Shared dtvDataview As DataView = Nothing
    ''' <summary>
    ''' Row IDs of each status are 0 until LoadData runs, and stay 0 for any status whose lookup
    ''' finds no single row, because Val of an empty string is 0.
    ''' </summary>
    Public Shared lStatusID_Open As Long = 0
    Public Shared lStatusID_Received As Long = 0
    Public Shared lStatusID_Investigation As Long = 0
    Public Shared lStatusID_Specification As Long = 0
    Public Shared lStatusID_Estimation As Long = 0
    Public Shared lStatusID_Quoted As Long = 0
    Public Shared lStatusID_Accepted As Long = 0
    Public Shared lStatusID_Scheduled As Long = 0
    Public Shared lStatusID_Completed As Long = 0
    Public Shared lStatusID_QualityControl As Long = 0
    Public Shared lStatusID_Rework As Long = 0
    Public Shared lStatusID_InstalledTest As Long = 0
    Public Shared lStatusID_InstalledLive As Long = 0
    Public Shared lStatusID_OnHold As Long = 0
    Public Shared lStatusID_Cancelled As Long = 0
    Public Shared lStatusID_FollowUp As Long = 0
    Public Shared lStatusID_Closed As Long = 0

    ''' <summary>
    ''' Only triggers the shared load, since an instance holds no state of its own; constructing it
    ''' again reloads the view and every ID.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' The view must be set before the GetStatus calls below, which filter it; the meaning
            ' of the two Boolean arguments is left to GetParamDataView.
            dtvDataview = typConnection.prmParameters.GetParamDataView("SUPPORT_STATUS", True, False)

            ' Val turns the returned ID text into a number, e.g. "42" gives 42 and an empty result
            ' gives 0.
            lStatusID_Open = Val(GetStatus(eSupportStatus.Open, ReturnTypes.ID, typConnection))
            lStatusID_Received = Val(GetStatus(eSupportStatus.Received, ReturnTypes.ID, typConnection))
            lStatusID_Investigation = Val(GetStatus(eSupportStatus.Investigation, ReturnTypes.ID, typConnection))
            lStatusID_Specification = Val(GetStatus(eSupportStatus.Specification, ReturnTypes.ID, typConnection))
            lStatusID_Estimation = Val(GetStatus(eSupportStatus.Estimation, ReturnTypes.ID, typConnection))
            lStatusID_Quoted = Val(GetStatus(eSupportStatus.Quoted, ReturnTypes.ID, typConnection))
            lStatusID_Accepted = Val(GetStatus(eSupportStatus.Accepted, ReturnTypes.ID, typConnection))
            lStatusID_Scheduled = Val(GetStatus(eSupportStatus.Scheduled, ReturnTypes.ID, typConnection))
            lStatusID_Completed = Val(GetStatus(eSupportStatus.Completed, ReturnTypes.ID, typConnection))
            lStatusID_QualityControl = Val(GetStatus(eSupportStatus.QualityControl, ReturnTypes.ID, typConnection))
            lStatusID_Rework = Val(GetStatus(eSupportStatus.Rework, ReturnTypes.ID, typConnection))
            lStatusID_InstalledTest = Val(GetStatus(eSupportStatus.InstalledTest, ReturnTypes.ID, typConnection))
            lStatusID_InstalledLive = Val(GetStatus(eSupportStatus.InstalledLive, ReturnTypes.ID, typConnection))
            lStatusID_OnHold = Val(GetStatus(eSupportStatus.OnHold, ReturnTypes.ID, typConnection))
            lStatusID_Cancelled = Val(GetStatus(eSupportStatus.Cancelled, ReturnTypes.ID, typConnection))
            lStatusID_FollowUp = Val(GetStatus(eSupportStatus.FollowUp, ReturnTypes.ID, typConnection))
            lStatusID_Closed = Val(GetStatus(eSupportStatus.Closed, ReturnTypes.ID, typConnection))

        Catch Ex As Exception
            ' If a failure happens part way, the IDs already assigned keep their new values and
            ' the rest keep their earlier ones.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the requested column of the single row whose Numfield1 equals the status value, as
    ''' text; an empty string means no row, more than one row, an unlisted return field, or an
    ''' error.
    ''' </summary>
    Public Shared Function GetStatus(ByVal eStatus As eSupportStatus, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        Dim strRet As String = ""

        Try

            ' Needs LoadData first: while the view is still Nothing, this access throws, the
            ' handler reports it and the empty string is returned.
            With dtvDataview
                ' The enum is concatenated as its numeric value, so a member whose value is 4
                ' yields the filter " [Numfield1] = 4".
                Select Case eStatus
                    Case eSupportStatus.Closed
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Closed
                    Case eSupportStatus.FollowUp
                        .RowFilter = " [Numfield1] = " & eSupportStatus.FollowUp
                    Case eSupportStatus.Received
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Received
                    Case eSupportStatus.Investigation
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Investigation
                    Case eSupportStatus.Specification
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Specification
                    Case eSupportStatus.Estimation
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Estimation
                    Case eSupportStatus.Quoted
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Quoted
                    Case eSupportStatus.Accepted
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Accepted
                    Case eSupportStatus.Scheduled
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Scheduled
                    Case eSupportStatus.Completed
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Completed
                    Case eSupportStatus.QualityControl
                        .RowFilter = " [Numfield1] = " & eSupportStatus.QualityControl
                    Case eSupportStatus.Rework
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Rework
                    Case eSupportStatus.InstalledTest
                        .RowFilter = " [Numfield1] = " & eSupportStatus.InstalledTest
                    Case eSupportStatus.InstalledLive
                        .RowFilter = " [Numfield1] = " & eSupportStatus.InstalledLive
                    Case eSupportStatus.OnHold
                        .RowFilter = " [Numfield1] = " & eSupportStatus.OnHold
                    Case eSupportStatus.Cancelled
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Cancelled
                    ' Open has no case of its own, so it and any other unlisted value filter on 0.
                    Case Else
                        .RowFilter = " [Numfield1] = " & 0
                End Select

                ' Exactly one match is required; duplicate Numfield1 values give the same empty
                ' result as a missing row.
                If .Count = 1 Then
                    ' The filter is not cleared afterwards, so the view stays narrowed to this row
                    ' until the next lookup changes it.
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            strRet = .Item(0)("Description").ToString
                        Case ManageParameters.ReturnTypes.ID
                            strRet = .Item(0)("ID").ToString
                        Case ManageParameters.ReturnTypes.NumField1
                            strRet = .Item(0)("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            strRet = .Item(0)("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            strRet = .Item(0)("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            strRet = .Item(0)("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            strRet = .Item(0)("NumField5").ToString
                        Case ManageParameters.ReturnTypes.FlagField1
                            strRet = .Item(0)("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            strRet = .Item(0)("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            strRet = .Item(0)("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            strRet = .Item(0)("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            strRet = .Item(0)("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.TextField1
                            strRet = .Item(0)("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            strRet = .Item(0)("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            strRet = .Item(0)("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            strRet = .Item(0)("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            strRet = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return strRet
    End Function

    ''' <summary>
    ''' Works in reverse of GetStatus: finds the row by its ID and casts its Numfield1 value to the
    ''' enum.
    ''' </summary>
    Public Shared Function GetStatusEnum(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eSupportStatus
        Try
            dtvDataview.RowFilter = "ID = " & lStatusID
            ' With no match, the function result is never assigned, so it comes back as the enum's
            ' default, whose underlying value is 0.
            If dtvDataview.Count > 0 Then
                GetStatusEnum = CType(dtvDataview.Item(0)("Numfield1"), eSupportStatus)
            End If
            ' Clearing the filter restores the full view; an exception before this line skips it
            ' and leaves the ID filter set.
            dtvDataview.RowFilter = ""
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
