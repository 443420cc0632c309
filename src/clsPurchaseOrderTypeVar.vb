''' <summary>
''' Keeps one shared, lazily loaded DataView of the PURCHASE_ORDER_TYPE parameter rows and answers
''' three lookups against it: from a type enum to a chosen column, from a code to an ID, and from an
''' ID back to the enum. Each lookup loads the view on first use, narrows it by setting RowFilter,
''' and reads the first matching row. The view and its filter are shared by every caller, so each
''' call replaces the filter the previous call left. Any exception, including one raised while
''' loading, goes to the connection's error handler, and the method then returns its default.
''' </summary>
Public Class clsPurchaseOrderTypeVar

    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' If loading throws, _dtvView stays Nothing, and the next lookup tries to load it
            ' again.
            _dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_ORDER_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the view cannot be loaded or no row matches. The name of eField is used as
    ''' the column name to read.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As ePurchaseOrderType, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = CType(6, ManageParameters.ReturnTypes)) As String
        Dim sValue As String = ""
        Try
            If _dtvView Is Nothing Then Call LoadData(typConnection)

            If _dtvView Is Nothing Then Return ""

            ' The filter is built from the enum's numeric value, so a member whose value is 3
            ' gives "NumField1 = 3".
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then sValue = _dtvView.Item(0)(eField.ToString)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Returns 0 when no row has the code. Otherwise the row's ID is read into a String and
    ''' converted to Long on return.
    ''' </summary>
    Public Shared Function GetID(ByVal sCode As String, ByVal typConnection As clsConnectionVars) As Long
        Dim sID As String = "0"
        Try
            If _dtvView Is Nothing Then Call LoadData(typConnection)
            If _dtvView Is Nothing Then Return 0

            _dtvView.RowFilter = "Code = " & typConnection.dbcConnector.Str2RowFilter(sCode)
            If _dtvView.Count > 0 Then sID = _dtvView.Item(0).Item("ID")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sID
    End Function

    ''' <summary>
    ''' Returns SundryOrder only when the view cannot be loaded. When no row has the ID, eStatus
    ''' keeps its default, the enum's zero value.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseOrderType
        Dim eStatus As ePurchaseOrderType

        Try
            If _dtvView Is Nothing Then Call LoadData(typConnection)

            If _dtvView Is Nothing Then Return ePurchaseOrderType.SundryOrder

            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then eStatus = _dtvView.Item(0)("NumField1")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eStatus
    End Function
End Class
