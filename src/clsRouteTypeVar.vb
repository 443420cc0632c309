' Caches the ROUTE_CODE_LINE_TYPE parameter view in a shared field and answers two lookups from
' it: a field value for a route type, and an eFatigueReason for a row ID. Both lookups call
' LoadData on first use and then set RowFilter on the same shared view before reading its first
' matching row, so each call replaces the filter left by the previous one. Failures go to the
' connection's error handler, and the default result is returned.
Imports CentralHandlerLibrary
Imports System.Reflection
Imports ManageParameters
Imports ManageParameters.ManageParameters

''' <summary>
''' class to store Route Types
''' </summary>
Public Class clsRouteTypeVar
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("ROUTE_CODE_LINE_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up a Parameter value.
    ''' </summary>
    ''' <returns>The value in the requested field of the route type's row</returns>
    Public Shared Function GetValue(ByVal eRouteType As RouteTypeEnum, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ReturnTypes = CType(6, ReturnTypes)) As String
        Dim sString As String = ""

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            ' LoadData swallows its own exceptions, so the view can still be Nothing here;
            ' returning early avoids a null reference on RowFilter.
            If _dtvView Is Nothing Then
                Return ""
            End If

            ' VB string concatenation turns the enum into its numeric value, so a route type with
            ' value 3 gives the filter "NumField1 = 3".
            _dtvView.RowFilter = "NumField1 = " & eRouteType

            If _dtvView.Count > 0 Then
                ' The column name is the enum member's name from eField.ToString, and the default
                ' is the member with value 6; only the first filtered row is read, and no match
                ' leaves the empty string.
                sString = CType(_dtvView.Item(0)(eField.ToString), String)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sString
    End Function

    ''' <summary>
    ''' Gets the enum value of the RouteTypeID
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lRouteTypeID As Long, ByVal typConnection As clsConnectionVars) As eFatigueReason
        Dim eReason As eFatigueReason = eFatigueReason.Unknown

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return eReason
            End If

            ' This filters by the row's ID, while GetValue filters by NumField1; the NumField1 of
            ' the match becomes the returned enum.
            _dtvView.RowFilter = "ID = " & lRouteTypeID

            If _dtvView.Count > 0 Then
                eReason = CType(_dtvView.Item(0)("NumField1"), eFatigueReason)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try
        Return eReason
    End Function

End Class
