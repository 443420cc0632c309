' Maps record-status enum values to rows of two parameter tables, one for "current" status and one
' for "active" status, and back again. Both tables are loaded together on first use into shared
' DataViews, and every lookup then narrows one view by changing its RowFilter. The filter stays
' set after each call, so all callers share the same filtered view. Each lookup has two fallbacks:
' one value when the views could not be loaded, and the function's default when no row matches or
' an exception is reported to the connection's handler.
Imports ManageParameters
Imports CentralHandlerLibrary

Public Class clsRMS_RecordStatusVar
    ''' <summary>
    ''' Shared cache for the "RMS_CURRENTSTATUS" parameter rows; stays Nothing until LoadData
    ''' succeeds, so every lookup checks it and retries the load.
    ''' </summary>
    Private Shared _dtvCurStatus As DataView
    Private Shared _dtvActStatus As DataView

    ''' <summary>
    ''' Fills both cached views in one pass. A failure is reported rather than thrown, which leaves
    ''' a view Nothing and lets callers fall back to their "not loaded" value.
    ''' </summary>
    Private Shared Sub LoadData(typConnection As clsConnectionVars)
        Try
            _dtvCurStatus = typConnection.prmParameters.GetParamDataView("RMS_CURRENTSTATUS", True, False)
            _dtvActStatus = typConnection.prmParameters.GetParamDataView("RMS_ACTIVESTATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a current-status row by its enum value and returns the column named by eField. For
    ''' example, the default ReturnTypes.Description reads the "Description" column, because
    ''' eField.ToString is used as the column name.
    ''' </summary>
    Public Shared Function GetValue_Cur(eStatus As eRMS_RecordCurStatus, typConnection As clsConnectionVars, Optional eField As ReturnTypes = ReturnTypes.Description) As String
        GetValue_Cur = ""
        Try
            If _dtvCurStatus Is Nothing Then LoadData(typConnection)
            ' The second check catches a load that failed, returning an empty string instead of
            ' filtering a null view.
            If _dtvCurStatus Is Nothing Then Return ""

            ' NumField1 holds the status's enum value. The filter overwrites whatever an earlier
            ' lookup left on this shared view.
            _dtvCurStatus.RowFilter = "NumField1 = " & eStatus
            If _dtvCurStatus.Count > 0 Then
                ' Only the first matching row is used. If nothing matches, the empty string set
                ' above is returned.
                GetValue_Cur = _dtvCurStatus.Item(0)(eField.ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetValue_Act(eStatus As eRMS_RecordActStatus, typConnection As clsConnectionVars, Optional eField As ReturnTypes = ReturnTypes.Description) As String
        GetValue_Act = ""
        Try
            If _dtvActStatus Is Nothing Then LoadData(typConnection)
            If _dtvActStatus Is Nothing Then Return ""

            _dtvActStatus.RowFilter = "NumField1 = " & eStatus
            If _dtvActStatus.Count > 0 Then
                GetValue_Act = _dtvActStatus.Item(0)(eField.ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reverse lookup that maps a table row ID to the enum value stored in NumField1.
    ''' </summary>
    Public Shared Function GetEnumValue_Cur(lStatusID As Long, typConnection As clsConnectionVars) As eRMS_RecordCurStatus
        GetEnumValue_Cur = Nothing
        Try
            If _dtvCurStatus Is Nothing Then LoadData(typConnection)
            ' If the table cannot be loaded, the result is InStorage. If the ID simply has no row,
            ' the result is the Nothing default, which is the enum's zero value.
            If _dtvCurStatus Is Nothing Then Return eRMS_RecordCurStatus.InStorage

            _dtvCurStatus.RowFilter = "ID = " & lStatusID
            If _dtvCurStatus.Count > 0 Then
                GetEnumValue_Cur = _dtvCurStatus.Item(0)("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetEnumValue_Act(lStatusID As Long, typConnection As clsConnectionVars) As eRMS_RecordActStatus
        GetEnumValue_Act = Nothing
        Try
            If _dtvActStatus Is Nothing Then LoadData(typConnection)
            ' Same fallback split as the current-status version, with Open used when the table
            ' cannot be loaded.
            If _dtvActStatus Is Nothing Then Return eRMS_RecordActStatus.Open

            _dtvActStatus.RowFilter = "ID = " & lStatusID
            If _dtvActStatus.Count > 0 Then
                GetEnumValue_Act = _dtvActStatus.Item(0)("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the table row ID for a status, which is 0 both when the table is not loaded and when
    ''' no row matches.
    ''' </summary>
    Public Shared Function GetCurStatusID(eStatus As eRMS_RecordCurStatus, typConnection As clsConnectionVars) As Long
        Try
            If _dtvCurStatus Is Nothing Then LoadData(typConnection)
            If _dtvCurStatus Is Nothing Then Return 0
            _dtvCurStatus.RowFilter = "NumField1 = " & eStatus
            If _dtvCurStatus.Count > 0 Then
                GetCurStatusID = _dtvCurStatus.Item(0)("ID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetActStatusID(eStatus As eRMS_RecordActStatus, typConnection As clsConnectionVars) As Long
        Try
            If _dtvActStatus Is Nothing Then LoadData(typConnection)
            If _dtvActStatus Is Nothing Then Return 0
            _dtvActStatus.RowFilter = "NumField1 = " & eStatus
            If _dtvActStatus.Count > 0 Then
                GetActStatusID = _dtvActStatus.Item(0)("ID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
