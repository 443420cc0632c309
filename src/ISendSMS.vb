''' <summary>
''' Contract that sends a batch of SMS log entries over a connection and returns a Boolean.
''' </summary>
Public Interface ISendSMS
    Function SendSMS(ByVal lstSMSLog As List(Of cls_SMSLog), ByVal typConnection As clsConnectionVars) As Boolean
End Interface
