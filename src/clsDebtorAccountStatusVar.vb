' Loads the DEBTOR_ACCOUNT_STATUS parameter rows into a DataView once, at construction. Lookups
' then filter that view on Numfield1 by a status value and return one named column. Errors go to
' the connection's handler, and GetValue then returns an empty string.
Option Explicit On
Imports CommonLibrary
Imports ICS_Enums
Imports CentralHandlerLibrary


Public Class clsDebtorAccountStatusVar

#Region "INTERNAL    Dataview"
    ''' <summary>
    ''' Stays Nothing if loading fails, so GetValue throws inside its Try and returns "".
    ''' </summary>
    Private dtvDataview As DataView = Nothing
#End Region

    ''' <summary>
    ''' Initializes data handling
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads DEBTOR_ACCOUNT_STATUS values. 
    ''' </summary>
    Private Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            dtvDataview = clsParamVar.GetParamDataView(typConnection, "DEBTOR_ACCOUNT_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gets a filtered value from the DEBTOR_ACCOUNT_STATUS
    ''' </summary>
    Public Function GetValue(ByVal eStatus As EnumDebtorAccountStatus, ByVal eReturnField As ManageParameters.ReturnTypes,
                            ByVal typConnection As clsConnectionVars) As String

        Dim strReturnValue As String = ""

        Try

            With dtvDataview
                ' Each call replaces the shared filter; a status of 3 gives the filter
                ' "[Numfield1] = 3".
                .RowFilter = " [Numfield1] = " & CStr(Val(eStatus))

                ' Zero matches and duplicate matches both leave the empty string rather than
                ' picking a row.
                If .Count = 1 Then
                    ' The member name of eReturnField is used as the column name, so it must match
                    ' a column in the view.
                    strReturnValue = .Item(0).Item(eReturnField.ToString).ToString
                End If

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnValue

    End Function


End Class
