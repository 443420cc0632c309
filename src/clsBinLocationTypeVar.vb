''' <summary>
''' Looks up rows of the WMS_BIN_LOCATION_TYPE parameter table, which are loaded once into a shared
''' DataView that both public functions reuse. GetFieldValue filters the view by ID and returns one
''' named column as text, while GetID filters by NumField1 and returns the matching row's ID. The
''' view is filled on the first call from either function and nothing in the class reloads it. Both
''' functions overwrite RowFilter on the same shared view, so each call has to set its own filter
''' before it reads.
''' </summary>
Public Class clsBinLocationTypeVar
    ''' <summary>
    ''' Shared cache of parameter rows; it is Nothing until the first lookup and stays Nothing if
    ''' loading fails.
    ''' </summary>
    Private Shared dtvData As DataView

    ''' <summary>
    ''' Fills the shared view from the parameter store; errors are reported and swallowed, so
    ''' dtvData may still be Nothing afterwards.
    ''' </summary>
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            dtvData = typConnection.prmParameters.GetParamDataView("WMS_BIN_LOCATION_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the requested column of the row with the given ID as a string, or an empty string
    ''' when no single row matches, the field is not one of the listed return types, the value is
    ''' DBNull, or an error occurs.
    ''' </summary>
    Public Shared Function GetFieldValue(ByVal lID As Int64, ByVal eReturnField As ManageParameters.ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        Dim strResult As String = ""
        Try
            If dtvData Is Nothing Then
                LoadData(typConnection)
            End If

            With dtvData
                ' For example, lID 5 gives the filter " [ID] = 5".
                .RowFilter = " [ID] = " & lID

                ' Exactly one row is required; zero matches and duplicate IDs both fall through to
                ' the empty result.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description
                            strResult = .Item(0)("Description").ToString
                        Case ManageParameters.ReturnTypes.ID
                            strResult = .Item(0)("ID").ToString
                        Case ManageParameters.ReturnTypes.NumField1
                            strResult = .Item(0)("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            strResult = .Item(0)("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            strResult = .Item(0)("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            strResult = .Item(0)("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            strResult = .Item(0)("NumField5").ToString
                        Case ManageParameters.ReturnTypes.FlagField1
                            strResult = .Item(0)("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            strResult = .Item(0)("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            strResult = .Item(0)("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            strResult = .Item(0)("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            strResult = .Item(0)("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.TextField1
                            strResult = .Item(0)("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            strResult = .Item(0)("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            strResult = .Item(0)("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            strResult = .Item(0)("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            strResult = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Returns the ID of the first row whose NumField1 equals the given type value, or 0 when
    ''' nothing matches or an error occurs, since an unassigned Int64 function result is 0.
    ''' </summary>
    Public Shared Function GetID(ByVal eValue As BinLocationType, ByVal typConnection As clsConnectionVars) As Int64
        Try
            If dtvData Is Nothing Then
                LoadData(typConnection)
            End If
            dtvData.RowFilter = "NumField1 = " & eValue
            If dtvData.Count > 0 Then
                GetID = CLng(dtvData.Item(0)("ID"))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
