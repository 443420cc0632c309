' Configures mail sending on top of CentralHandlerLibrary.clsMail. Each constructor that takes a
' connection first applies the server, port and SSL values it is given and then calls
' GetSMTPDetails, which lays the stored EMAIL_SETUP settings over them. Stored settings therefore
' win over arguments. SendMail passes straight through to the base class.
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ManageParameters
Public Class clsMail
    Inherits CentralHandlerLibrary.clsMail


    ''' <summary>
    ''' Loads the default EMAIL_SETUP parameter (the one whose Code holds the ID of the EMAILING_TYPE
    ''' DefaultEmailingType) and lets each non-empty setting override
    ''' what the constructor set, so it must run after those assignments. With no connection or no
    ''' parameter nothing changes. An exception is reported and keeps the settings already applied.
    ''' </summary>
    Private Sub GetSMTPDetails(typConnection As clsConnectionVars)
        Try
            If typConnection Is Nothing Then
                Exit Sub
            End If
            Dim prmSMTP As cls_Param
            prmSMTP = clsParamVar.GetClass(typConnection, "EMAIL_SETUP", ReturnTypes.Code, CStr(clsParamVar.GetID(typConnection, "EMAILING_TYPE", eEmailingType.DefaultEmailingType, ReturnTypes.NumField1)))
            If prmSMTP IsNot Nothing Then
                ' Empty text and a non-positive port in the parameter mean the value already set
                ' is kept.
                If prmSMTP.TextField1 <> "" Then
                    MyBase.SMTPServer = prmSMTP.TextField1
                End If
                If prmSMTP.NumField2 > 0 Then
                    MyBase.Port = prmSMTP.NumField2
                End If
                ' Login and password are applied only together. EnableSSL comes from FlagField2
                ' only in that case, so without stored credentials the constructor's SSL choice
                ' stays.
                If prmSMTP.TextField3 <> "" And prmSMTP.Password <> "" Then
                    Dim sEncryptKey As String = "CommonLibrary.Encryption"
                    Dim Encrypt As New Encryption(sEncryptKey)
                    Dim spwd As String = prmSMTP.Password
                    Dim sLogin As String = prmSMTP.TextField3
                    Encrypt.Decrypt(spwd)
                    MyBase.Credentials = New Net.NetworkCredential(sLogin, spwd)
                    MyBase.EnableSSL = prmSMTP.FlagField2
                End If
                If prmSMTP.Description <> "" Then
                    MyBase.From = prmSMTP.Description
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves every setting at the base class defaults, and no parameters are read.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(sSMTPServer As String, typConnection As DBStructure.clsConnectionVars)
        Try
            ' The server is set before GetSMTPDetails so that a stored server name can replace it.
            MyBase.SMTPServer = sSMTPServer
            GetSMTPDetails(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub New(sSMTPServer As String, iPortNo As Integer, typConnection As DBStructure.clsConnectionVars)
        MyBase.SMTPServer = sSMTPServer

        Try
            ' A port of zero or less keeps the base class port.
            If iPortNo > 0 Then
                MyBase.Port = iPortNo
            End If
            GetSMTPDetails(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub New(sSMTPServer As String, iPortNo As Integer, bEnableSSLEncryption As Boolean, typConnection As DBStructure.clsConnectionVars)
        MyBase.SMTPServer = sSMTPServer
        Try
            If iPortNo > 0 Then
                MyBase.Port = iPortNo
            End If
            ' Only True is applied, so passing False leaves the base default rather than turning
            ' SSL off.
            If bEnableSSLEncryption Then
                MyBase.EnableSSL = bEnableSSLEncryption
            End If
            GetSMTPDetails(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shadows hides the base SendMail only for calls made through this type, and every argument is
    ''' forwarded unchanged.
    ''' </summary>
    Public Shadows Function SendMail(sSubject As String, sBody As String, sFrom As String, sTo As String, Optional ByVal sCCTo As String = "", Optional ByVal sBCCTo As String = "", Optional bIsHTMLMail As Boolean = True, Optional objMailAttachment As List(Of System.Net.Mail.Attachment) = Nothing) As Boolean
        Return MyBase.SendMail(sSubject, sBody, sFrom, sTo, sCCTo, sBCCTo, bIsHTMLMail, objMailAttachment)
    End Function


End Class
