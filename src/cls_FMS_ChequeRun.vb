''' <summary>
''' Holds one cheque run's header fields. The _Cheques array stays Nothing until something assigns
''' the run's cheques to it.
''' </summary>
Public Class cls_FMS_ChequeRun

    Public ID As Long
    Public RunNumber As String = ""
    Public ChequeDate As System.DateTime
    Public WhenCreated As System.DateTime
    Public CreatedByID As Long
    Public BankAccountID As Long
    Public LastUpdated As System.DateTime
    Public LastUserID As Long
    Public _Cheques() As DBStructure.cls_ChequeRegister

End Class
