''' <summary>
''' The Status EnumValues [VC2] used in EmailLogDetail table. Refer cls_EmailLogDetails.cs class.
''' </summary>
Public Enum EnumEmailLogDetailStatus

    ''' <summary>
    ''' Values are explicit, so success, failure and pending states are not ordered by number.
    ''' </summary>
    Send_Successful = 1
    Resend_Successful = 2
    Resend_Fail = 3
    Pending = 4
    Send_Fail = 5
    Manual_Complete = 6
    Created = 7
    Web_Pending = 8
    Cancel = 9
    CreateEmailFailed = 10
    Scheduled = 11
    Default_Email = 12

End Enum
