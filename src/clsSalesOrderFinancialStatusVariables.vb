' Caches the SALES_ORDER_FINANCIAL_STATUS parameter rows in a shared DataView and answers three
' lookups against it: a named field of a status by ID, the ID for an enum value matched through
' NumField1, and the enum value for an ID. The view and the language ID it was loaded under are
' shared by all instances, and constructing an instance only forces a reload. GetStatus and
' GetStatusID reload when the current language differs from the cached one, while GetEnumValue
' loads only when nothing is cached. Every lookup sets RowFilter on the shared view, so the filter
' stays as the last lookup left it.
Option Strict On

Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

Public Class clsSalesOrderFinancialStatusVariables
    ''' <summary>
    ''' Language ID in effect at the last successful load; if loading throws, it keeps its old
    ''' value, so the next lookup tries again.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    Private Shared _dtvData As DataView = Nothing

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvData = typConnection.prmParameters.GetParamDataView("SALES_ORDER_FINANCIAL_STATUS",
                                                                    True, False)
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetStatus(ByVal lStatusID As Long, ByVal eReturnField As ManageParameters.ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        GetStatus = ""
        Try
            ' Reloads when nothing is cached or the language has changed; for example, a view
            ' cached under language 1 is reloaded when the current language is 2.
            If _dtvData Is Nothing Or _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                LoadData(typConnection)
            End If
            With _dtvData
                .RowFilter = " [ID] = " & lStatusID
                ' Exactly one row must match; zero or duplicate IDs return an empty string, as
                ' does any ReturnTypes value not listed below.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            GetStatus = .Item(0).Item("Description").ToString
                        Case ManageParameters.ReturnTypes.ID
                            GetStatus = .Item(0).Item("ID").ToString
                        Case ManageParameters.ReturnTypes.NumField1
                            GetStatus = .Item(0).Item("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            GetStatus = .Item(0).Item("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            GetStatus = .Item(0).Item("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            GetStatus = .Item(0).Item("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            GetStatus = .Item(0).Item("NumField5").ToString
                        Case ManageParameters.ReturnTypes.FlagField1
                            GetStatus = .Item(0).Item("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            GetStatus = .Item(0).Item("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            GetStatus = .Item(0).Item("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            GetStatus = .Item(0).Item("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            GetStatus = .Item(0).Item("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.TextField1
                            GetStatus = .Item(0).Item("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            GetStatus = .Item(0).Item("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            GetStatus = .Item(0).Item("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            GetStatus = .Item(0).Item("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            GetStatus = .Item(0).Item("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Finds the status whose NumField1 holds the enum's integer value. With no match the function
    ''' returns 0, and with several matches it takes the first row in the view's order.
    ''' </summary>
    Public Shared Function GetStatusID(eStatus As eSalesOrdFinancialStatus, ByVal typConnection As clsConnectionVars) As Long
        Try
            If _dtvData Is Nothing Or _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                LoadData(typConnection)
            End If
            With _dtvData
                .RowFilter = "NumField1 = " & CInt(eStatus)
                If .Count > 0 Then
                    GetStatusID = CLng(.Item(0).Item("ID"))
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The language check is skipped here. If loading leaves nothing cached, Exit Function returns
    ''' the enum's zero value.
    ''' </summary>
    Public Shared Function GetEnumValue(lStatusID As Long, ByVal typConnection As clsConnectionVars) As eSalesOrdFinancialStatus
        Try
            If _dtvData Is Nothing Then LoadData(typConnection)
            If _dtvData Is Nothing Then Exit Function

            With _dtvData
                .RowFilter = "ID = " & lStatusID
                If .Count > 0 Then
                    ' A DBNull or non-numeric NumField1 makes this conversion throw; the error is
                    ' reported and the enum's zero value is returned.
                    Return CType(.Item(0).Item("NumField1"), eSalesOrdFinancialStatus)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
