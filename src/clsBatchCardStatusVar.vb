' Maps batch card status enum values to fields of the BATCH_CARD_STATUS parameter rows, and row
' IDs back to enum values, through one cached DataView. Each lookup loads the view on first use,
' sets its row filter, then reads the first matching row.
Imports System.Reflection
Imports ManageParameters

Public Class clsBatchCardStatusVar

    ''' <summary>
    ''' Shared by both lookups and left holding whichever filter was applied last.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("BATCH_CARD_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As eBatchCardStatus, ByVal typConnection As clsConnectionVars, Optional eField As ReturnTypes = ReturnTypes.ID) As String

        Dim sReturnValue As String = ""

        Try
            ' If loading failed, the view stays Nothing, so the next call tries loading again.
            If _dtvView Is Nothing Then LoadData(typConnection)

            If _dtvView Is Nothing Then Return ""

            'Get Description by status value
            _dtvView.RowFilter = "NumField1 = " & eStatus
            ' The name of eField picks the column, so ReturnTypes.ID reads "ID"; with no matching
            ' row, the empty string is returned.
            If _dtvView.Count > 0 Then sReturnValue = CType(_dtvView(0)(eField.ToString()), String)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function


    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eBatchCardStatus

        Dim intReturnValue As eBatchCardStatus

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            If _dtvView Is Nothing Then Return eBatchCardStatus.Entered

            _dtvView.RowFilter = "ID = " & lStatusID
            ' With no matching ID, the result keeps the enum's zero value.
            If _dtvView.Count > 0 Then intReturnValue = CType(_dtvView(0)("NumField1"), eBatchCardStatus)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return intReturnValue

    End Function

End Class
