''' <summary>
''' Holds one journal line as public fields; Clone returns a MemberwiseClone copy, which fully
''' separates the two objects because every field is a value type or a String.
''' </summary>
Public Class cls_FMS_JournalDetail

    Public ID As Long
    Public JournalHeaderID As Long
    Public JournalLineNo As Long
    Public GL_LocationID As Long
    Public GL_AccountID As Long
    Public Amount As Decimal
    Public Description As String = ""
    Public IsReconciled As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ParentJournalID As Long
    Public EnteredAmount As Double

    Public BASCategoryID As Long

    Public ExchangeRate As Decimal
    Public CurrencyID As Long

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_JournalDetail
        ' This new instance is returned only if MemberwiseClone throws, after the error has been
        ' reported.
        Clone = New cls_FMS_JournalDetail()

        Try
            Clone = MemberwiseClone()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
