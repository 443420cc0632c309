''' <summary>
''' Looks up cheque status details from a parameter table held in a DataView that is shared by every
''' instance and every call. The constructor and GetValue both call LoadData first, which fetches
''' the "CHEQUE_STATUS" view when the cache is empty. GetValue filters that view by the status
''' enum's numeric value and returns one requested column as a string. Errors are passed to the
''' connection's handler instead of being thrown, so a failed lookup returns an empty string.
''' </summary>
Public Class clsChequeStatusVar
    Private Shared lLastLanguageID As Long
    ''' <summary>
    ''' Nothing until the first successful load. After that it is reused across instances and calls.
    ''' </summary>
    Private Shared dtvDataview As System.Data.DataView = Nothing

    ''' <summary>
    ''' Building an instance only primes the shared cache. Any failure is reported to the handler,
    ''' so construction itself does not throw.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Shared Sub LoadData(typConnection As clsConnectionVars)
        Try
            If lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Or dtvDataview Is Nothing Then
                dtvDataview = typConnection.prmParameters.GetParamDataView("CHEQUE_STATUS", True, False)
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetValue(eStatus As eChequeStatus, typConnection As clsConnectionVars, Optional eReturnField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
        Dim sRetval As String = ""
        Dim dtView As System.Data.DataView
        Try
            Call LoadData(typConnection)
            dtView = dtvDataview

            ' The filter is set on the shared view itself, so it stays in place for later users of
            ' dtvDataview. For example, a status whose value is 3 gives " [Numfield1] = 3".
            dtView.RowFilter = " [Numfield1] = " & Val(eStatus)
            ' If no row matches, or more than one does, sRetval stays "".
            If dtView.Count = 1 Then
                Select Case eReturnField

                    Case ManageParameters.ReturnTypes.Description
                        sRetval = dtView.Item(0).Item("Description").ToString

                    Case ManageParameters.ReturnTypes.ID
                        sRetval = dtView.Item(0).Item("ID").ToString

                    Case ManageParameters.ReturnTypes.NumField1
                        sRetval = dtView.Item(0).Item("NumField1").ToString

                    Case ManageParameters.ReturnTypes.NumField2
                        sRetval = dtView.Item(0).Item("NumField2").ToString

                    Case ManageParameters.ReturnTypes.NumField3
                        sRetval = dtView.Item(0).Item("NumField3").ToString

                    Case ManageParameters.ReturnTypes.NumField4
                        sRetval = dtView.Item(0).Item("NumField4").ToString

                    Case ManageParameters.ReturnTypes.NumField5
                        sRetval = dtView.Item(0).Item("NumField5").ToString

                    Case ManageParameters.ReturnTypes.FlagField1, ManageParameters.ReturnTypes.FlagField2, ManageParameters.ReturnTypes.FlagField3, ManageParameters.ReturnTypes.FlagField4, ManageParameters.ReturnTypes.FlagField5
                        ' Subtracting 9 turns the enum value into the column suffix. A ReturnTypes
                        ' value of 10 therefore reads FlagField1.
                        sRetval = dtView.Item(0).Item("FlagField" & (eReturnField - 9).ToString).ToString

                    Case ManageParameters.ReturnTypes.TextField1, ManageParameters.ReturnTypes.TextField2, ManageParameters.ReturnTypes.TextField3, ManageParameters.ReturnTypes.TextField4, ManageParameters.ReturnTypes.TextField5
                        ' The offset here is 14, so a ReturnTypes value of 15 reads TextField1.
                        sRetval = dtView.Item(0).Item("TextField" & (eReturnField - 14).ToString).ToString

                End Select
            End If
            dtView = Nothing

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRetval

    End Function
End Class
