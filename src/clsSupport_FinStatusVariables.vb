Imports ICS_Enums
Public Class clsSupport_FinStatusVariables
    ''' <summary>
    ''' Shared by all instances and filled once by LoadData; GetStatus and GetStatusEnum both
    ''' reassign its RowFilter, so each lookup changes which rows the view exposes.
    ''' </summary>
    Private Shared dtvDataview As DataView
    ''' <summary>
    ''' Cached parameter IDs, one per financial status. They stay 0 until LoadData runs, and stay 0
    ''' for any status whose lookup finds no single matching row, because Val of an empty string is
    ''' 0.
    ''' </summary>
    Public Shared lStatusID_Cancelled As Long = 0
    Public Shared lStatusID_Entered As Long = 0
    Public Shared lStatusID_Support As Long = 0
    Public Shared lStatusID_Priced As Long = 0
    Public Shared lStatusID_ReadyToInvoice As Long = 0
    Public Shared lStatusID_InvoicedCompleted As Long = 0

    ''' <summary>
    ''' Constructing an instance only triggers the shared load, since the instance holds no state of
    ''' its own; any failure is reported through the connection's error handler rather than thrown.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' The body runs only while the shared view is Nothing, so repeated calls and later instances
    ''' reuse the first load. The six IDs are read after the view is assigned because GetStatus
    ''' reads from that view.
    ''' </summary>
    Public Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            If dtvDataview Is Nothing Then
                dtvDataview = typConnection.prmParameters.GetParamDataView("SUPPORT_FIN_STATUS", True, False)
                ' GetStatus returns the ID as text and Val turns it into a number, so "42" becomes
                ' 42 and "" becomes 0.
                lStatusID_Cancelled = Val(GetStatus(eSupportFinancialStatus.Cancelled, ManageParameters.ReturnTypes.ID, typConnection))
                lStatusID_Entered = Val(GetStatus(eSupportFinancialStatus.Entered, ManageParameters.ReturnTypes.ID, typConnection))
                lStatusID_Support = Val(GetStatus(eSupportFinancialStatus.Support, ManageParameters.ReturnTypes.ID, typConnection))
                lStatusID_Priced = Val(GetStatus(eSupportFinancialStatus.Priced, ManageParameters.ReturnTypes.ID, typConnection))
                lStatusID_ReadyToInvoice = Val(GetStatus(eSupportFinancialStatus.Ready_to_Invoice, ManageParameters.ReturnTypes.ID, typConnection))
                lStatusID_InvoicedCompleted = Val(GetStatus(eSupportFinancialStatus.Invoiced_Completed, ManageParameters.ReturnTypes.ID, typConnection))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' LoadData must have set the view first; otherwise the With block throws, the handler reports
    ''' it and an empty string is returned. The result is the requested column, as text, of the
    ''' single row whose Numfield1 equals the status's numeric value.
    ''' </summary>
    Public Shared Function GetStatus(ByVal eStatus As eSupportFinancialStatus, ByVal eReturnField As ManageParameters.ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        Dim strReturnType As String = ""
        Try
            With dtvDataview
                Select Case eStatus
                    Case eSupportFinancialStatus.Cancelled
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Cancelled
                    Case eSupportFinancialStatus.Support
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Support
                    Case eSupportFinancialStatus.Priced
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Priced
                    Case eSupportFinancialStatus.Ready_to_Invoice
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Ready_to_Invoice
                    Case eSupportFinancialStatus.Invoiced_Completed
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Invoiced_Completed
                    ' Entered, and any status value not listed above, both filter on Entered's
                    ' value.
                    Case Else
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Entered
                End Select
                ' Zero or several matching rows leave the result empty, so callers get an empty
                ' string rather than an arbitrary row.
                If .Count = 1 Then
                    ' Any return type not listed here also leaves the result empty.
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            strReturnType = .Item(0)("Description").ToString

                        Case ManageParameters.ReturnTypes.ID
                            strReturnType = .Item(0)("ID").ToString
                        Case ManageParameters.ReturnTypes.NumField1
                            strReturnType = .Item(0)("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            strReturnType = .Item(0)("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            strReturnType = .Item(0)("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            strReturnType = .Item(0)("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            strReturnType = .Item(0)("NumField5").ToString
                        Case ManageParameters.ReturnTypes.FlagField1
                            strReturnType = .Item(0)("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            strReturnType = .Item(0)("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            strReturnType = .Item(0)("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            strReturnType = .Item(0)("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            strReturnType = .Item(0)("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.TextField1
                            strReturnType = .Item(0)("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            strReturnType = .Item(0)("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            strReturnType = .Item(0)("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            strReturnType = .Item(0)("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            strReturnType = .Item(0)("TextField5").ToString

                    End Select
                End If
            End With
        Catch ex As Exception
            ' After a reported error the empty or partly set result is still returned below, so
            ' callers cannot tell a failure from a missing row.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturnType
    End Function

    ''' <summary>
    ''' Works in the reverse direction to GetStatus: it finds the row with the given parameter ID
    ''' and converts that row's Numfield1 to the enum. If no row matches, the enum's default value
    ''' of 0 is returned.
    ''' </summary>
    Public Shared Function GetStatusEnum(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eSupportFinancialStatus
        Dim lReturn As eSupportFinancialStatus
        Try
            dtvDataview.RowFilter = "ID = " & lStatusID
            If dtvDataview.Count > 0 Then
                ' Takes the first matching row, with Numfield1 implicitly converted to the enum
                ' type.
                lReturn = dtvDataview.Item(0)("Numfield1")
            End If
            ' Clears the filter so the view again shows every row. If an exception occurs before
            ' this line, it is skipped and the ID filter stays in place until the next lookup
            ' reassigns it.
            dtvDataview.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lReturn
    End Function

End Class
