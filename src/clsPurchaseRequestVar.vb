' Looks up descriptions and enum values for purchase request statuses, line statuses and types
' from parameter tables, holding each list in a shared DataView that is loaded on first use. Each
' getter calls LoadData if its view is still Nothing, then sets the view's RowFilter and reads the
' first matching row. Value getters match an enum against NumField1 and return a column of that
' row. Enum getters match a row ID and convert that row's NumField1 back to the enum. Because the
' views are shared, each call replaces the filter left by the previous one.
Option Strict On
Option Explicit On
Imports ManageParameters

Public Class clsPurchaseRequestVar

    ''' <summary>
    ''' Cached views shared by all callers. They stay Nothing until LoadData assigns them, and each
    ''' keeps whatever RowFilter the last lookup set.
    ''' </summary>
    Private Shared _dtvStatus As DataView
    Private Shared _dtvLineStatus As DataView
    Private Shared _dtvType As DataView

    ''' <summary>
    ''' Loads all three views together, so the first lookup of any kind fills the others too. If an
    ''' exception occurs, any view not yet assigned stays Nothing, and the next lookup that finds it
    ''' Nothing tries loading again.
    ''' </summary>
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvStatus = typConnection.prmParameters.GetParamDataView("PURCHASE_REQUEST_STATUS", True, False)
            _dtvLineStatus = typConnection.prmParameters.GetParamDataView("PURCHASE_REQUEST_LINE_STATUS", True, False)
            _dtvType = typConnection.prmParameters.GetParamDataView("PURCHASE_REQUEST_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the enum's numeric value against NumField1 and returns the column whose name is the
    ''' eField member's name, so ReturnTypes.Description reads the Description column. It returns an
    ''' empty string when no row matches or the view could not be loaded.
    ''' </summary>
    Public Shared Function GetStatusValue(ByVal eStatus As ePurchaseRequestStatus, ByVal typConnection As clsConnectionVars, Optional eField As ReturnTypes = ReturnTypes.Description) As String
        GetStatusValue = ""
        Try
            If _dtvStatus Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvStatus Is Nothing Then
                Return ""
            Else
                _dtvStatus.RowFilter = "NumField1 = " & eStatus
                If _dtvStatus.Count > 0 Then
                    GetStatusValue = CStr(_dtvStatus.Item(0).Item(eField.ToString))
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Works in reverse of GetStatusValue: it finds the row by its ID and converts that row's
    ''' NumField1 to the enum. Entered is returned only when the view could not be loaded; when no
    ''' row has that ID, the result is the enum's zero value.
    ''' </summary>
    Public Shared Function GetStatusEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseRequestStatus
        Try
            If _dtvStatus Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvStatus Is Nothing Then
                Return ePurchaseRequestStatus.Entered
            Else
                _dtvStatus.RowFilter = "ID = " & lStatusID
                If _dtvStatus.Count > 0 Then
                    GetStatusEnumValue = CType(_dtvStatus.Item(0).Item("NumField1"), ePurchaseRequestStatus)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetStatusValue, run against the line status view.
    ''' </summary>
    Public Shared Function GetLineStatusValue(ByVal eStatus As ePurchaseRequestLineStatus, ByVal typConnection As clsConnectionVars, Optional eField As ReturnTypes = ReturnTypes.Description) As String
        GetLineStatusValue = ""
        Try
            If _dtvLineStatus Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvLineStatus Is Nothing Then
                Return ""
            Else
                _dtvLineStatus.RowFilter = "NumField1 = " & eStatus
                If _dtvLineStatus.Count > 0 Then
                    GetLineStatusValue = CStr(_dtvLineStatus.Item(0).Item(eField.ToString))
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetStatusEnumValue for line statuses, falling back to Entered only when the view is
    ''' missing.
    ''' </summary>
    Public Shared Function GetLineStatusEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseRequestLineStatus
        Try
            If _dtvLineStatus Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvLineStatus Is Nothing Then
                Return ePurchaseRequestLineStatus.Entered
            Else
                _dtvLineStatus.RowFilter = "ID = " & lStatusID
                If _dtvLineStatus.Count > 0 Then
                    GetLineStatusEnumValue = CType(_dtvLineStatus.Item(0).Item("NumField1"), ePurchaseRequestLineStatus)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup over the request type view; eField again names the column to return.
    ''' </summary>
    Public Shared Function GetTypeValue(ByVal eType As ePurchaseRequestType, ByVal typConnection As clsConnectionVars, Optional eField As ReturnTypes = ReturnTypes.Description) As String
        GetTypeValue = ""
        Try
            If _dtvType Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvType Is Nothing Then
                Return ""
            Else
                _dtvType.RowFilter = "NumField1 = " & eType
                If _dtvType.Count > 0 Then
                    GetTypeValue = CStr(_dtvType.Item(0).Item(eField.ToString))
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ID-to-enum lookup for types. It returns StockRequest when the view could not be loaded and
    ''' the enum's zero value when no row matches.
    ''' </summary>
    Public Shared Function GetTypeEnumValue(ByVal lTypeID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseRequestType
        Try
            If _dtvType Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvType Is Nothing Then
                Return ePurchaseRequestType.StockRequest
            Else
                _dtvType.RowFilter = "ID = " & lTypeID
                If _dtvType.Count > 0 Then
                    GetTypeEnumValue = CType(_dtvType.Item(0).Item("NumField1"), ePurchaseRequestType)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
