' Looks up one field of a subcontractor payment status from the SUBCONTRACTOR_PAYMENT_STATUS
' parameter list and returns it as text. The list is held in a Shared DataView, so all instances
' and callers share one copy. The constructor reloads it, and GetValue loads it on first use if
' nothing is cached yet. Each call filters that shared view by the status enum's numeric value
' against Numfield1, then reads the requested column from the single matching row.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

'============================================================================================================================================================
Public Class clsSubcontractorPaymentStatusVar

    ''' <summary>
    ''' Shared cache of the parameter rows. It stays Nothing until LoadData succeeds, and its
    ''' RowFilter stays set to the last status requested.
    ''' </summary>
    Private Shared dtvDataview As DataView = Nothing

    Public Sub New(typConnection As clsConnectionVars)
        Try
            ' Replaces the shared view for every user of the class, not only this instance.
            Call LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    '------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Shared Sub LoadData(typConnection As clsConnectionVars)
        Try
            ' If GetParamDataView throws, the error is reported and the previous view, possibly
            ' Nothing, is kept.
            dtvDataview = typConnection.prmParameters.GetParamDataView("SUBCONTRACTOR_PAYMENT_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetValue(ByVal eStatus As eSubcontractorPaymentStatus,
                                    ByVal eReturnField As ManageParameters.ReturnTypes,
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sReturnValue As String = ""
        Try
            ' Loads lazily, so GetValue works even if no instance was ever constructed.
            If (IsNothing(dtvDataview)) Then
                Call LoadData(typConnection)
            End If

            With dtvDataview
                ' Example: a status enum member with value 3 gives the filter ' [Numfield1] = 3'.
                .RowFilter = " [Numfield1] = " & Val(eStatus)

                ' Exactly one match is required. Zero or several matching rows leave the result as
                ' an empty string, as does a ReturnTypes value not handled below.
                If (.Count = 1) Then
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            sReturnValue = .Item(0)("Description").ToString
                        Case ManageParameters.ReturnTypes.ID
                            sReturnValue = .Item(0)("ID").ToString
                        Case ManageParameters.ReturnTypes.Numfield1
                            sReturnValue = .Item(0)("NumField1").ToString
                        Case ManageParameters.ReturnTypes.Numfield2
                            sReturnValue = .Item(0)("NumField2").ToString
                        Case ManageParameters.ReturnTypes.Numfield3
                            sReturnValue = .Item(0)("NumField3").ToString
                        Case ManageParameters.ReturnTypes.Numfield4
                            sReturnValue = .Item(0)("NumField4").ToString
                        Case ManageParameters.ReturnTypes.Numfield5
                            sReturnValue = .Item(0)("NumField5").ToString
                        Case ManageParameters.ReturnTypes.Flagfield1
                            sReturnValue = .Item(0)("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.Flagfield2
                            sReturnValue = .Item(0)("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.Flagfield3
                            sReturnValue = .Item(0)("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.Flagfield4
                            sReturnValue = .Item(0)("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.Flagfield5
                            sReturnValue = .Item(0)("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.Textfield1
                            sReturnValue = .Item(0)("TextField1").ToString
                        Case ManageParameters.ReturnTypes.Textfield2
                            sReturnValue = .Item(0)("TextField2").ToString
                        Case ManageParameters.ReturnTypes.Textfield3
                            sReturnValue = .Item(0)("TextField3").ToString
                        Case ManageParameters.ReturnTypes.Textfield4
                            sReturnValue = .Item(0)("TextField4").ToString
                        Case ManageParameters.ReturnTypes.Textfield5
                            sReturnValue = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With

        Catch ex As Exception
            ' Any exception, including one from a view still Nothing after a failed load, is
            ' reported here, and the empty string is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function
    '----------------------------------------------------------------------------------------------------------------------------------------------------------
End Class
