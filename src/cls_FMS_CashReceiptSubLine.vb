' Holds one cash receipt sub-line as public fields, plus a second group of underscore-prefixed
' fields for working values such as balances, selection and display text. Clone gives a
' field-by-field copy.
#Region "Imports"
Imports ICS_Enums
#End Region

Public Class cls_FMS_CashReceiptSubLine

#Region "Data Declaration"
    Public ID As Long
    Public CashReceiptsHeaderID As Long
    Public DocumentRefID As Long
    Public DocumentType As eReceiptSubLineDoctype
    Public Amount As Decimal
    Public DiscountAmount As Decimal
    Public InvoiceID As Long
    Public Notes As String = ""
#End Region

#Region "User Variables Declaration"
    Public _OrigNotes As String = ""
    Public _NewBalance As Decimal
    Public _Outstanding As Decimal
    Public _Selected As Boolean
    Public _InvoiceNo As String = ""
    Public _InvoiceDate As Date
    Public _DocTypeCode As String = ""
    Public _DocReference As String = ""

    Public _DocumentDate As Date

#End Region

#Region "Populate Methods"
    Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptSubLine
        ' If MemberwiseClone fails, this fresh sub-line with default values is returned instead of
        ' a copy.
        Dim typSubLine As New DBStructure.cls_FMS_CashReceiptSubLine
        Try
            ' MemberwiseClone copies each field as it stands, so the copy can be edited without
            ' changing the original.
            typSubLine = Me.MemberwiseClone
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSubLine
    End Function

#End Region


End Class
