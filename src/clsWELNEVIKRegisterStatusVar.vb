' Looks up one WELNEVIK_REGISTER_STATUS parameter row by status and returns a chosen column of it
' as text. The constructor calls LoadData, which stores the parameter DataView in dtvDataview.
' GetValue then narrows that same view with a RowFilter on each call. Every failure is reported to
' chlHandler, and GetValue falls back to an empty string.
Imports CentralHandlerLibrary
Imports ManageParameters

''' <summary>
''' Loads the WELNEVIK_REGISTER_STATUS parameter rows once, at construction. Parameter changes made
''' afterwards are not seen by this instance.
''' </summary>
Public Class clsWELNEVIKRegisterStatusVar
    ''' <summary>
    ''' Stays Nothing if LoadData fails; GetValue then throws inside its With block, reports the
    ''' error and returns an empty string.
    ''' </summary>
    Dim dtvDataview As DataView = Nothing

    Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New()
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub


    Private Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' The returned view is kept for the object's life, so every GetValue filter acts on
            ' this one view.
            dtvDataview = typConnection.prmParameters.GetParamDataView("WELNEVIK_REGISTER_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Public Function GetValue(ByVal eStatus As eWELNEVIKRegisterStatus, ByVal eReturnField As ManageParameters.ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With dtvDataview
                ' The filter replaces any filter left by an earlier call and stays on the view
                ' afterwards. A status whose numeric value is 3 gives the filter [Numfield1] = 3.
                .RowFilter = " [Numfield1] = " & Val(eStatus)

                ' Exactly one match is required. No row, or two parameter rows sharing the same
                ' Numfield1, leaves sReturn empty, as does a ReturnTypes value not listed below.
                If .Count = 1 Then
                    ' ToString turns a DBNull column into an empty string, so a missing value and
                    ' an unmatched status look the same to the caller.
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Code
                            sReturn = .Item(0)("Code").ToString
                        Case ManageParameters.ReturnTypes.Description
                            sReturn = .Item(0)("Description").ToString
                        Case ManageParameters.ReturnTypes.ID
                            sReturn = .Item(0)("ID").ToString
                        Case ManageParameters.ReturnTypes.NumField1
                            sReturn = .Item(0)("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            sReturn = .Item(0)("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            sReturn = .Item(0)("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            sReturn = .Item(0)("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            sReturn = .Item(0)("NumField5").ToString
                        Case ManageParameters.ReturnTypes.FlagField1
                            sReturn = .Item(0)("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            sReturn = .Item(0)("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            sReturn = .Item(0)("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            sReturn = .Item(0)("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            sReturn = .Item(0)("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.TextField1
                            sReturn = .Item(0)("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            sReturn = .Item(0)("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            sReturn = .Item(0)("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            sReturn = .Item(0)("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            sReturn = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sReturn
    End Function

End Class
