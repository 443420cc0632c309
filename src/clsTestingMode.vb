''' <summary>
''' Shared process-wide settings; TestingMode starts as True, so it stays on unless changed at run
''' time or here.
''' </summary>
Public Class clsTestingMode
   Public Shared TestingMode As Boolean = True   'Make sure you change it when you deploy it to live
   Public Shared SMSReceiver As String = ""

   Public Class Email
      Public Shared Receiver As String = "receiver.test@mailhost.example"
      Public Shared Sender As String = "sender.test@mailhost.example"
   End Class

   Public Class ServerInfo
      Public Shared ServerInfoFontColour As Drawing.Color = Drawing.Color.Blue
   End Class

End Class
