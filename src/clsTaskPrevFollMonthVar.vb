''' <summary>
''' Caches the TASKPREVFOLLMONTH parameter rows as a shared DataView and answers lookups against it.
''' The lookups translate between parameter IDs, individual column values and eTaskPrevFollMonth
''' values, which are stored in NumField1. The view and the language it was loaded for are shared by
''' all instances, and the constructor only triggers a load. GetData and GetID reload when the view
''' is missing or the current language differs from the one recorded. GetEnumValue reloads only when
''' the view is missing. Every lookup sets RowFilter on the same shared view, so the filter left in
''' place is the one from the last lookup.
''' </summary>
Public Class clsTaskPrevFollMonthVar
    Private Const PARAM_NAME As String = "TASKPREVFOLLMONTH"
    Private Shared _dtvData As System.Data.DataView = Nothing
    ''' <summary>
    ''' Holds the language that was current at the last load. GetData and GetID compare it with the
    ''' current language to decide whether to reload.
    ''' </summary>
    Private Shared _lLastLanguageID As Long


    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Records the language after fetching the view. If the fetch throws, the error is handled here
    ''' and _dtvData can stay Nothing.
    ''' </summary>
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvData = typConnection.prmParameters.GetParamDataView(PARAM_NAME, True, False)
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when no row or more than one row matches, or when eReturnField is
    ''' not one of the listed cases.
    ''' </summary>
    Public Shared Function GetData(ByVal lID As Long, ByVal eReturnField As ManageParameters.ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        GetData = ""
        Try
            If _dtvData Is Nothing Or (_lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID) Then
                LoadData(typConnection)
            End If
            With _dtvData
                ' For lID 12 the filter is " [ID] = 12".
                .RowFilter = " [ID] = " & lID
                ' Exactly one match is required, so a duplicate ID gives an empty result rather
                ' than the first row.
                If .Count = 1 Then
                    ' Each ReturnTypes value reads the column of the same name. ToString turns
                    ' NULL into an empty string.
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            GetData = .Item(0)("Description").ToString
                        Case ManageParameters.ReturnTypes.ID
                            GetData = .Item(0)("ID").ToString
                        Case ManageParameters.ReturnTypes.NumField1
                            GetData = .Item(0)("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            GetData = .Item(0)("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            GetData = .Item(0)("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            GetData = .Item(0)("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            GetData = .Item(0)("NumField5").ToString
                        Case ManageParameters.ReturnTypes.FlagField1
                            GetData = .Item(0)("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            GetData = .Item(0)("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            GetData = .Item(0)("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            GetData = .Item(0)("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            GetData = .Item(0)("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.TextField1
                            GetData = .Item(0)("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            GetData = .Item(0)("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            GetData = .Item(0)("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            GetData = .Item(0)("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            GetData = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reverse lookup that finds the parameter row whose NumField1 equals the enum's integer value
    ''' and returns its ID.
    ''' </summary>
    Public Shared Function GetID(ByVal eValue As eTaskPrevFollMonth, ByVal typConnection As clsConnectionVars) As Long
        Try
            If _dtvData Is Nothing Or (_lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID) Then
                LoadData(typConnection)
            End If
            ' For an enum value of 2 the filter is "NumField1 = 2".
            _dtvData.RowFilter = "NumField1 = " & CInt(eValue)
            ' With several matches the first row wins. With none, GetID is never assigned and
            ' returns the Long default of 0.
            If _dtvData.Count > 0 Then GetID = _dtvData.Item(0).Item("ID")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps a parameter ID back to its enum value, with RunAsRescheduled as the result when nothing
    ''' matches or the view cannot be loaded.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lValueID As Long, ByVal typConnection As clsConnectionVars) As eTaskPrevFollMonth
        GetEnumValue = eTaskPrevFollMonth.RunAsRescheduled
        Try
            If _dtvData Is Nothing Then
                LoadData(typConnection)
            End If
            ' LoadData handles its own errors, so the view can still be Nothing after a failed
            ' load and is checked before it is used.
            If _dtvData IsNot Nothing Then
                _dtvData.RowFilter = "ID = " & lValueID
                ' The NumField1 value is converted implicitly to eTaskPrevFollMonth, and when
                ' several rows share the ID the first one is used.
                If _dtvData.Count > 0 Then GetEnumValue = _dtvData.Item(0).Item("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
