' Looks up reservation status rows from the RMS_RESSTATUS parameter set. It loads them once into a
' shared DataView on first use, then maps between enum values (matched against NumField1) and row
' IDs. Each public function loads lazily, sets RowFilter on the one shared view and reads the
' first matching row, so every call replaces the filter left by the previous one. Exceptions go to
' the connection's error handler, and the function then returns whatever value it had reached.
Imports ManageParameters
Imports CentralHandlerLibrary

Public Class clsRMS_ReservationStatusVar
    ''' <summary>
    ''' This cache is shared by all callers and stays Nothing until LoadData succeeds, so a failed
    ''' load is tried again on the next call.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("RMS_RESSTATUS", True, False)
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Filters on NumField1 equal to the enum's numeric value (a status of 2 gives "NumField1 = 2")
    ''' and returns the column named by eField, ID by default. Returns an empty string when the view
    ''' could not be loaded or no row matches.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As eRMS_ReservationStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ReturnTypes.ID) As String
        Dim sReturn As String = ""
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return "" 'Invalid Parameter type...
            Else
                _dtvView.RowFilter = "NumField1 = " & eStatus
                If _dtvView.Count > 0 Then
                    ' eField.ToString gives the member name, which has to match a column name in
                    ' the view.
                    sReturn = _dtvView(0)(eField.ToString)
                End If
            End If
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Filters by row ID and converts that row's NumField1 through an enum name lookup. When no row
    ''' matches, the uninitialised return value comes back. When the view could not be loaded,
    ''' Active is returned.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eRMS_ReservationStatus
        Dim eReturn As ePurchaseCreditStatus
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            If _dtvView Is Nothing Then
                Return eRMS_ReservationStatus.Active 'Invalid Parameter type...
            Else
                _dtvView.RowFilter = "ID = " & lStatusID
                If _dtvView.Count > 0 Then
                    Call [Enum].TryParse([Enum].GetName(GetType(ePurchaseCreditStatus), CInt(_dtvView(0)("NumField1"))), eReturn)
                End If
            End If
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try

        Return eReturn

    End Function

    ''' <summary>
    ''' Returns the ID of the first row whose NumField1 equals the enum's value, or 0 when no row
    ''' matches.
    ''' </summary>
    Public Shared Function GetStatusID(ByVal eStatus As eRMS_ReservationStatus, ByVal typConnection As clsConnectionVars) As Long
        Dim lReturn As Long
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                lReturn = _dtvView(0)("ID")
            End If

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try

        Return lReturn

    End Function

End Class
