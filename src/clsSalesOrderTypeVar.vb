' Caches the SALES_ORDER_TYPE parameter rows in one shared DataView and answers lookups against
' it: default IDs, mapping between ID and code, and per-type flag checks. Each public method loads
' the view lazily through LoadData, then sets RowFilter and reads the first matching row. Because
' the filter lives on the shared view, every call replaces the filter left by the previous call.
' On an exception the connection's error handler is called and the method returns whatever its
' result held, normally 0, "" or False.
Imports System.Reflection

Public Class clsSalesOrderTypeVar

    ''' <summary>
    ''' Shared by all callers and connections; it is filled once by whichever call first finds it
    ''' empty and is not reloaded afterwards in this class.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("SALES_ORDER_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Public Shared Function GetDefaultID(ByVal typConnection As clsConnectionVars) As Long
        Dim lDefaultID As Long = 0
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            ' LoadData catches its own exceptions, so the view can still be Nothing here; this
            ' check turns that into a 0 result instead of a null reference.
            If _dtvView Is Nothing Then
                Return 0
            End If
            ' If several rows carry FlagField1 = 1, the first row in the view's order is used.
            _dtvView.RowFilter = "FlagField1 = 1"
            If _dtvView.Count > 0 Then
                ' The ID text is implicitly converted to Long, so "42" becomes 42. A non-numeric
                ' ID throws, the handler runs and 0 is returned.
                lDefaultID = _dtvView.Item(0).Item("ID").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lDefaultID
    End Function

    Public Shared Function GetDefaultIDCounterSales(ByVal typConnection As clsConnectionVars) As Long
        Dim lDefaultID As Long = 0
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return 0
            End If
            ' Same lookup as GetDefaultID, but it selects the row flagged in FlagField4.
            _dtvView.RowFilter = "FlagField4 = 1"
            If _dtvView.Count > 0 Then
                lDefaultID = _dtvView.Item(0).Item("ID").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lDefaultID
    End Function

    Public Shared Function GetID(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As Long
        Dim lID As Long = 0
        Try

            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return 0
            End If
            ' The code is passed through the connector's Str2RowFilter before it is joined into
            ' the filter expression, while the ID-based lookups below join lID directly.
            _dtvView.RowFilter = "Code = " & typConnection.dbcConnector.Str2RowFilter(sCode)
            If _dtvView.Count > 0 Then
                lID = _dtvView.Item(0).Item("ID").ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lID
    End Function

    Public Shared Function GetCode(ByVal typConnection As clsConnectionVars, ByVal lID As String) As String
        Dim sCode As String = ""
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return ""
            End If
            ' lID is appended as text, so an empty lID leaves the incomplete expression "ID = ".
            ' Setting that filter throws, and the method then returns "".
            _dtvView.RowFilter = "ID = " & lID
            If _dtvView.Count > 0 Then
                sCode = _dtvView.Item(0).Item("Code").ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sCode
    End Function

    Public Shared Function UniqueChassisOrderType(ByVal typConnection As clsConnectionVars, ByVal lID As String) As Boolean
        Dim bIsUniqueChassis As Boolean = False
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return False
            End If
            _dtvView.RowFilter = "ID = " & lID
            If _dtvView.Count > 0 Then
                ' The flag is compared as text, so only a value whose string form is exactly "1"
                ' counts. A value of "True" or "01" gives False.
                If _dtvView.Item(0).Item("FlagField5").ToString = "1" Then
                    bIsUniqueChassis = True
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bIsUniqueChassis
    End Function

    Public Shared Function MakeToOrderOrderType(ByVal typConnection As clsConnectionVars, ByVal lID As String) As Boolean
        Dim bMakeToOrder As Boolean = False
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return False
            End If
            _dtvView.RowFilter = "ID = " & lID
            If _dtvView.Count > 0 Then
                If _dtvView.Item(0).Item("FlagField2").ToString = "1" Then
                    bMakeToOrder = True
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bMakeToOrder
    End Function

    Public Shared Function MatchingProductSalesOrderType(ByVal typConnection As clsConnectionVars,
                                                         ByVal lID As String) As Boolean
        Dim bMatchingProduct As Boolean = False
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return False
            End If
            _dtvView.RowFilter = "ID = " & lID
            ' AndAlso ensures row 0 is read only when the filter matched at least one row.
            If _dtvView.Count > 0 AndAlso _dtvView(0)("FlagField3").ToString = "1" Then
                bMatchingProduct = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bMatchingProduct
    End Function

End Class
