' Looks up customer order physical status rows from a parameter table and converts between row
' IDs, enum values and single column values. All three public functions share one cached DataView.
' Each loads the view through LoadData on first use, then narrows it by setting RowFilter before
' reading the first matching row. Because the view is shared and each call replaces its filter, a
' lookup leaves the view filtered to its own criteria until the next call. Errors go to the
' connection's error handler, and the function returns its default.
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports ManageParameters

Public Class clsCustomerOrderPhysicalStatusVariables

    ''' <summary>
    ''' Shared by all callers and loaded only once. It stays Nothing if loading failed, so the next
    ''' call tries loading again.
    ''' </summary>
    Private Shared _dtvData As DataView

#Region "Methods"

    ''' <summary>
    ''' Fills the shared cache from the parameter table. On failure the cache keeps its previous
    ''' value and the error is reported as critical.
    ''' </summary>
    Private Shared Sub LoadData(typConnection As clsConnectionVars)
        Try
            _dtvData = typConnection.prmParameters.GetParamDataView("CUSTOMER_ORDER_PHYSICAL_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the chosen column of the row whose ID equals lStatusID, as text. Returns an empty
    ''' string when loading fails, when no single row matches, or when eReturnField is not one of
    ''' the listed cases.
    ''' </summary>
    Public Shared Function GetStatus(lStatusID As Long, eReturnField As ReturnTypes, typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            If _dtvData Is Nothing Then
                LoadData(typConnection)
            End If
            ' This second check covers a load that failed and left the cache empty.
            If _dtvData Is Nothing Then Return strReturn

            With _dtvData
                .RowFilter = " [ID] = " & lStatusID
                ' Requires exactly one match, so both a missing ID and a duplicated ID give an
                ' empty string.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Description
                            strReturn = .Item(0)("Description").ToString
                        Case ReturnTypes.ID
                            strReturn = .Item(0)("ID").ToString
                        Case ReturnTypes.NumField1
                            strReturn = .Item(0)("NumField1").ToString
                        Case ReturnTypes.NumField2
                            strReturn = .Item(0)("NumField2").ToString
                        Case ReturnTypes.NumField3
                            strReturn = .Item(0)("NumField3").ToString
                        Case ReturnTypes.NumField4
                            strReturn = .Item(0)("NumField4").ToString
                        Case ReturnTypes.NumField5
                            strReturn = .Item(0)("NumField5").ToString
                        Case ReturnTypes.FlagField1
                            strReturn = .Item(0)("FlagField1").ToString
                        Case ReturnTypes.FlagField2
                            strReturn = .Item(0)("FlagField2").ToString
                        Case ReturnTypes.FlagField3
                            strReturn = .Item(0)("FlagField3").ToString
                        Case ReturnTypes.FlagField4
                            strReturn = .Item(0)("FlagField4").ToString
                        Case ReturnTypes.FlagField5
                            strReturn = .Item(0)("FlagField5").ToString
                        Case ReturnTypes.TextField1
                            strReturn = .Item(0)("TextField1").ToString
                        Case ReturnTypes.TextField2
                            strReturn = .Item(0)("TextField2").ToString
                        Case ReturnTypes.TextField3
                            strReturn = .Item(0)("TextField3").ToString
                        Case ReturnTypes.TextField4
                            strReturn = .Item(0)("TextField4").ToString
                        Case ReturnTypes.TextField5
                            strReturn = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Finds the ID of the first row whose NumField1 holds the enum's integer value; for example,
    ''' an enum value of 3 gives the filter "NumField1 = 3". Returns 0 when nothing matches or
    ''' loading fails.
    ''' </summary>
    Public Shared Function GetStatusID(eStatus As eCustOrdPhysicalStatus, typConnection As clsConnectionVars) As Long
        Dim lReturn As Long
        Try
            If _dtvData Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvData Is Nothing Then Return lReturn
            _dtvData.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvData.Count > 0 Then
                lReturn = CLng(_dtvData(0)("ID"))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lReturn
    End Function

    ''' <summary>
    ''' Reverses GetStatusID by reading NumField1 of the first row with the given ID and casting it
    ''' to the enum.
    ''' </summary>
    Public Shared Function GetEnumValue(lStatusID As Long, typConnection As clsConnectionVars) As eCustOrdPhysicalStatus
        ' Cancelled is returned on a missing row, a failed load or an error, so callers cannot
        ' tell an unknown ID from a cancelled status.
        Dim eReturn As eCustOrdPhysicalStatus = eCustOrdPhysicalStatus.Cancelled
        Try
            If _dtvData Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvData IsNot Nothing Then
                _dtvData.RowFilter = "ID = " & lStatusID
                If _dtvData.Count > 0 Then
                    ' CInt throws on a DBNull NumField1. The catch block reports that error and
                    ' the result stays Cancelled.
                    eReturn = CType(CInt(_dtvData(0)("NumField1")), eCustOrdPhysicalStatus)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eReturn
    End Function
#End Region


End Class
