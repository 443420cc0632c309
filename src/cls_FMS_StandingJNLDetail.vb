''' <summary>
''' Holds one standing-journal line; Clone makes a MemberwiseClone copy, which fully separates the
''' two objects because every field is a value type or a String.
''' </summary>
Public Class cls_FMS_StandingJNLDetail

    Public ID As Long
    Public JournalHeaderID As Long
    Public JournalLineNo As Long
    Public GL_LocationID As Long
    Public GL_AccountID As Long
    Public Amount As Double
    Public Description As String = ""
    Public CurrencyID As Long
    Public ExchangeRate As Decimal

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_StandingJNLDetail
        ' Returned only when MemberwiseClone throws, after Err_Handler has reported it.
        Clone = New cls_FMS_StandingJNLDetail()

        Try
            Clone = MemberwiseClone()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
