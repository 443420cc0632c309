' Looks up put-away status rows from the PUT_AWAY_STATUS parameter list, which is loaded into a
' shared DataView on first use and then reused. Each lookup sets a RowFilter on that shared view
' and reads the first matching row. This maps between ePutawayStatus values (held in NumField1),
' row IDs and other columns.
Imports DBConnector
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsPutAwayStatusVar

    ''' <summary>
    ''' Stays Nothing until a load succeeds, and a failed load leaves it Nothing so the next call
    ''' tries again. The RowFilter set by the last lookup stays on it.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(typConnection As clsConnectionVars)

        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("PUT_AWAY_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Filters on NumField1 using the enum's numeric value, so a status of 2 gives NumField1 = 2.
    ''' It returns the column whose name is eField's enum member name. No match or a failed load
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function GetValue(eStatus As ePutawayStatus, typConnection As clsConnectionVars,
         Optional eField As ReturnTypes = 6) As String

        GetValue = ""

        Try

            If _dtvView Is Nothing Then : LoadData(typConnection) : End If

            If _dtvView Is Nothing Then
                GetValue = ""
                Exit Function
            End If

            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                GetValue = _dtvView(0).Item(eField.ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the ID column of the row whose NumField1 equals the status, or 0 when nothing
    ''' matches or the list could not be loaded.
    ''' </summary>
    Public Shared Function GetStatusID(eStatus As ePutawayStatus, typConnection As clsConnectionVars) As Long

        GetStatusID = Nothing

        Try

            If _dtvView Is Nothing Then : LoadData(typConnection) : End If

            If _dtvView Is Nothing Then
                GetStatusID = 0
                Exit Function
            End If

            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                GetStatusID = _dtvView(0).Item("ID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Works the reverse way from GetStatusID: it finds the row by ID and returns its NumField1 as
    ''' the enum. With no match or no data, the function returns the enum's default of 0.
    ''' </summary>
    Public Shared Function GetEnumValue(lID As Long, typConnection As clsConnectionVars) As ePutawayStatus

        Try

            If _dtvView Is Nothing Then : LoadData(typConnection) : End If

            If _dtvView Is Nothing Then
                Exit Function
            End If

            _dtvView.RowFilter = "ID = " & lID
            If _dtvView.Count > 0 Then
                GetEnumValue = _dtvView(0).Item("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
