' Gives cached lookups into the BAS_DOCUMENT_TYPE parameter list. The DataView and the language it
' was loaded for are Shared, so every instance reads the same data. The constructor calls
' LoadData, which fetches the view from prmParameters.GetParamDataView only when nothing is cached
' or the current language has changed. GetValue then filters that view and returns one column of
' one entry as text.
Imports ICS_Enums
''' <summary>
''' a class to have easy access to Bas Document Type
''' </summary>
Public Class clsBasDocumentTypeVar

    ''' <summary>
    ''' Shared across instances. GetValue changes its RowFilter in place, so the last filter set
    ''' stays on the view for the next caller.
    ''' </summary>
    Private Shared dtvDataview As DataView
    Private Shared lLastLanguageID As Long

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            Call LoadData(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    Private Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' Reloads on the first use or after a language switch, for example when the view was
            ' cached for language 1 and the code now runs in language 2. Otherwise construction
            ' reuses the existing view without calling GetParamDataView.
            If dtvDataview Is Nothing Or lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then

                lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

                dtvDataview = typConnection.prmParameters.GetParamDataView("BAS_DOCUMENT_TYPE")

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub


    ''' <summary>
    ''' Matches entries whose NumField1 equals the enum's numeric value; for example, a member worth
    ''' 3 gives the filter [Numfield1] = 3. A value is returned only when exactly one entry matches.
    ''' No match, several matches, or a ReturnTypes value not listed below all give an empty string.
    ''' </summary>
    Public Function GetValue(ByVal eType As eBasDocumentType, ByVal eReturnField As ManageParameters.ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        Dim sValue As String = ""
        Try

            With dtvDataview
                .RowFilter = " [Numfield1] = " & Val(eType)
                If .Count = 1 Then

                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            sValue = .Item(0).Item("Description").ToString

                        Case ManageParameters.ReturnTypes.ID
                            sValue = .Item(0).Item("ID").ToString

                        Case ManageParameters.ReturnTypes.NumField1
                            sValue = .Item(0).Item("NumField1").ToString

                        Case ManageParameters.ReturnTypes.NumField2
                            sValue = .Item(0).Item("NumField2").ToString

                        Case ManageParameters.ReturnTypes.NumField3
                            sValue = .Item(0).Item("NumField3").ToString

                        Case ManageParameters.ReturnTypes.NumField4
                            sValue = .Item(0).Item("NumField4").ToString

                        Case ManageParameters.ReturnTypes.NumField5
                            sValue = .Item(0).Item("NumField5").ToString

                        Case ManageParameters.ReturnTypes.FlagField1
                            sValue = .Item(0).Item("FlagField1").ToString

                        Case ManageParameters.ReturnTypes.FlagField2
                            sValue = .Item(0).Item("FlagField2").ToString

                        Case ManageParameters.ReturnTypes.FlagField3
                            sValue = .Item(0).Item("FlagField3").ToString

                        Case ManageParameters.ReturnTypes.FlagField4
                            sValue = .Item(0).Item("FlagField4").ToString

                        Case ManageParameters.ReturnTypes.FlagField5
                            sValue = .Item(0).Item("FlagField5").ToString

                        Case ManageParameters.ReturnTypes.TextField1
                            sValue = .Item(0).Item("TextField1").ToString

                        Case ManageParameters.ReturnTypes.TextField2
                            sValue = .Item(0).Item("TextField2").ToString

                        Case ManageParameters.ReturnTypes.TextField3
                            sValue = .Item(0).Item("TextField3").ToString

                        Case ManageParameters.ReturnTypes.TextField4
                            sValue = .Item(0).Item("TextField4").ToString

                        Case ManageParameters.ReturnTypes.TextField5
                            sValue = .Item(0).Item("TextField5").ToString

                    End Select

                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try


        Return sValue

    End Function


End Class
