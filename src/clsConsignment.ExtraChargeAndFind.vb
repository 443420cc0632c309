' Two shared helpers for consignments: one appends a single extra-charge line built from the extra
' charge tied to the consignment's transport mode, the other returns the ID of a consignment whose
' number or reference matches a code. Both catch exceptions, pass them to the connection's error
' handler and return a failure value (False or 0).
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports ICSGrid
Imports ManageParameters
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Xml.Serialization
Partial Public Class clsConsignment
    Implements iGetDetails


    Public Shared Function AddTransportExtraCharge(ByRef typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars) As Boolean
        Try

            ' A missing transport mode is not a failure: the method returns True without adding a
            ' line.
            If typConsignment.TransportModeID < 1 Then
                Return True
            End If
            Dim typCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge(typConsignment._TransportMode_ExtraChargeID, typConnection)
            ' Likewise when the lookup yields no charge with a positive ID, nothing is added and
            ' True is returned.
            If typCharge.ID < 1 Then
                Return True
            End If
            Dim typExtraLine As New cls_TMS_ConsignmentExtraCharges
            typExtraLine = New cls_TMS_ConsignmentExtraCharges
            typExtraLine.ChargeID = typCharge.ID
            ' Amounts start at zero with quantity 1; only the charge's identity, description,
            ' account, fuel-levy flag and code are copied.
            typExtraLine.ConsignmentID = 0
            typExtraLine.Description = typCharge.Description
            typExtraLine.GLAccountID = typCharge.GLAccountID
            typExtraLine.Override = YesNoType.No
            typExtraLine.Quantity = 1
            typExtraLine.Rate = 0
            typExtraLine.FixedAmount = 0
            typExtraLine.Total = 0
            typExtraLine._ApplyFuelLevy = typCharge.ApplyFuelLevy
            typExtraLine._ChargeCode = typCharge.Code

            ' The array is rebuilt through a list to append one line; nothing checks for an
            ' existing line, so repeated calls add duplicate lines.
            Dim lst As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
            lst.Add(typExtraLine)

            typConsignment.ExtraChargeLines = lst.ToArray
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Shared Function FindFirstConsignment(sCode As String, typConnection As clsConnectionVars) As Long
        Try
            ' Each half of the union can yield a row, so up to two rows come back, and only the
            ' first row is read.
            Dim sSQL As String = "SELECT TOP 1 ID FROM TMS_Consignment WHERE Consignment_Number = " & typConnection.dbcConnector.Str2SQL(sCode) & vbCrLf
            sSQL &= " UNION ALL " & vbCrLf
            sSQL &= "SELECT TOP 1 ID FROM TMS_Consignment WHERE Consignment_Reference = " & typConnection.dbcConnector.Str2SQL(sCode)

            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case Is = TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0
                ' False means rows exist, so control falls through to read the ID; True (empty)
                ' lands in Case Else and returns 0.
                Case Is = TrueFalseErrorType.False
                Case Else
                    Return 0
            End Select
            Return dst.Tables(0).Rows(0).Item("ID")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try
    End Function

End Class
