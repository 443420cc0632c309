' Looks up consignment financial status parameters by status enum and returns one chosen column as
' text. GetValue first calls LoadData. LoadData keeps one shared DataView for the whole
' application and fetches it again only when none is held or the handler's current language has
' changed since the last load. GetValue then narrows that view with a row filter on Numfield1 and
' reads a single field from the matching row. Failures in either method go to the connection's
' error handler rather than to the caller, so callers get an empty string instead of an exception.
Option Strict Off
Option Explicit On

Imports DBConnector
Imports ManageParameters
Imports System.Linq
Imports Newtonsoft.Json
Imports ICS_Enums

''' ---------------------------------------------------------------
''' Class      : clsConsignmentFinancialStatusVar
''' 
''' Description: Class that reads the consignment financial statuses from the parameters table 
'''
''' ---------------------------------------------------------------
Public Class clsConsignmentFinancialStatusVar
    ' Used for communication with the DB
    Private Shared dtvDataview As DataView
    ''' <summary>
    ''' Language ID the cached view was loaded for; it starts at 0 and is compared against the
    ''' current language on every load check.
    ''' </summary>
    Private Shared lLastLanguageID As Long

    ''' ---------------------------------------------------------------
    '''  Function Name : GetValue
    ''' ---------------------------------------------------------------
    '''   
    '''  Description   : Returns the entity value.
    '''                                                          
    ''' ---------------------------------------------------------------
    Public Shared Function GetValue(ByVal eStatus As eConsignFinStatus,
                                    ByVal eReturnField As ReturnTypes,
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sTemp As String = ""

        Try

            ' Runs on every call so that a language switch is picked up before the filter is
            ' applied.
            LoadData(typConnection)

            With dtvDataview
                ' The filter is set on the shared view and stays on it after the call; Val turns
                ' the enum into its number, so a status of 3 yields the filter [Numfield1] = 3.
                .RowFilter = " [Numfield1] = " & Val(eStatus)

                ' Zero rows or more than one match both leave sTemp empty, so a duplicated
                ' Numfield1 value reads the same as a missing one.
                If .Count = 1 Then
                    'Parameter was found

                    Select Case eReturnField
                        Case ReturnTypes.Description
                            sTemp = .Item(0).Item("Description").ToString()
                        Case ReturnTypes.ID
                            sTemp = .Item(0).Item("ID").ToString()
                        Case ReturnTypes.Numfield1
                            sTemp = .Item(0).Item("NumField1").ToString()
                        Case ReturnTypes.Numfield2
                            sTemp = .Item(0).Item("NumField2").ToString()
                        Case ReturnTypes.Numfield3
                            sTemp = .Item(0).Item("NumField3").ToString()
                        Case ReturnTypes.Numfield4
                            sTemp = .Item(0).Item("NumField4").ToString()
                        Case ReturnTypes.Numfield5
                            sTemp = .Item(0).Item("NumField5").ToString()
                        Case ReturnTypes.Flagfield1
                            sTemp = .Item(0).Item("FlagField1").ToString()
                        Case ReturnTypes.Flagfield2
                            sTemp = .Item(0).Item("FlagField2").ToString()
                        Case ReturnTypes.Flagfield3
                            sTemp = .Item(0).Item("FlagField3").ToString()
                        Case ReturnTypes.Flagfield4
                            sTemp = .Item(0).Item("FlagField4").ToString()
                        Case ReturnTypes.Flagfield5
                            sTemp = .Item(0).Item("FlagField5").ToString()
                        Case ReturnTypes.Textfield1
                            sTemp = .Item(0).Item("TextField1").ToString()
                        Case ReturnTypes.Textfield2
                            sTemp = .Item(0).Item("TextField2").ToString()
                        Case ReturnTypes.Textfield3
                            sTemp = .Item(0).Item("TextField3").ToString()
                        Case ReturnTypes.Textfield4
                            sTemp = .Item(0).Item("TextField4").ToString()
                        Case ReturnTypes.Textfield5
                            sTemp = .Item(0).Item("TextField5").ToString()
                        ' A return type not listed above leaves the empty string.
                        Case Else
                    End Select
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Empty when the status was not found, the field was not listed, or an error was handled
        ' above; a DBNull column also gives an empty string through ToString.
        Return sTemp

    End Function

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try

            ' Reloads when nothing is cached yet or the language has changed; both operands of Or
            ' are evaluated, so the language is read even on the first call.
            If dtvDataview Is Nothing Or lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Stored before the fetch, so if the fetch throws while a view is already cached,
                ' the older view stays and is treated as current for this language.
                lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                dtvDataview = typConnection.prmParameters.GetParamDataView("CONSIGN_FIN_STATUS", True, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
