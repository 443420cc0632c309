' Loads per-connection settings (language formats, printing margins, testing-mode values) into
' shared objects, and holds process-wide state such as the client library, socket, system info and
' a debug log. Initialise is the entry point; each overload runs SetLanguageObject,
' SetPrintingMargin and SetTestingModeInfo in that order against the same connection. The debug
' flag and log path come from the executing assembly's config file when the module's fields are
' first initialised, so changing the config later has no effect on a running process. LogData
' writes to the log only when that flag is set.
Imports System.Configuration
Imports CommonLibrary
Imports ClientSpecificInterface
Imports Winsock
Public Module Mod_GlobalVariables

   Friend gcmlFunction As New CommonLibrary.CommonFunctions
   Friend gcsiClient As ClientSpecificInterface.Library
   Public gEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")

   Public gwskClient As Winsock.Winsock
   Public sysInfo As SysInfoType

   ''' <summary>
   ''' Module fields initialise in declaration order, so the debug flag is read before the log
   ''' object is built from the configured path.
   ''' </summary>
   Public gDebugMode As Boolean = GetDebugMode()
   Public gLog As New LogSystem.TextFileLog(GetPath())

   ''' <summary>
   ''' Rebuilds the language format table from the database. An existing table is cleared rather
   ''' than replaced, so any holder of the same Hashtable reference sees the reload.
   ''' </summary>
   Public Sub SetLanguageObject(ByVal typConnection As clsConnectionVars)

      Try

         With typConnection.chlHandler
            If IsNothing(.Language) Then
               .Language = New CentralHandlerLibrary.clsLanguage
            End If

            If .Language.Formats Is Nothing Then
               .Language.Formats = New Hashtable
            Else
               .Language.Formats.Clear()
            End If

            Dim strSQL As String = clsLanguage.GetSQL_Formats(1, typConnection)
            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty is tri-state: Error reports and leaves Formats cleared, True (no
            ' rows) leaves it empty, and False means rows exist and are loaded.
            Dim typTrueFalseError As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If typTrueFalseError <> DBConnector.TrueFalseErrorType.Error Then
               If typTrueFalseError = DBConnector.TrueFalseErrorType.False Then
                  For lRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                     Dim drowData As DataRow = dtsDataset.Tables(0).Rows(lRow)
                     ' Assigning through the indexer, rather than calling Add, lets a repeated
                     ' Name overwrite the earlier row instead of throwing, so the last row wins.
                     typConnection.chlHandler.Language.Formats(drowData("Name").ToString) = drowData("FormatString").ToString
                     drowData = Nothing
                  Next lRow
               End If
            Else
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               Exit Sub
            End If
         End With

      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try


   End Sub

   ''' <summary>
   ''' Overload that also stores the client library object. Unlike the other overload, it rethrows
   ''' after reporting, so the caller's start-up fails on any error.
   ''' </summary>
   Public Sub Initialise(ByVal csiClient As Object, ByVal typConnection As clsConnectionVars)

      Try
         gcsiClient = csiClient
         SetLanguageObject(typConnection)
         SetPrintingMargin(typConnection)
         SetTestingModeInfo(typConnection, True)
      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
         Throw
      End Try

   End Sub

   ''' <summary>
   ''' Ensures a Multilingual processor exists before loading settings. Errors are reported but
   ''' swallowed, so the caller continues with whatever loaded before the failure.
   ''' </summary>
   Public Sub Initialise(ByVal typConnection As clsConnectionVars)

      Try
         If IsNothing(typConnection.mlpProcessor) Then
            typConnection.mlpProcessor = New Multilingual.Processor
         End If

         SetLanguageObject(typConnection)
         SetPrintingMargin(typConnection)
         SetTestingModeInfo(typConnection, True)

      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try

   End Sub

    Public Sub SetTestingModeInfo(ByVal typConnection As clsConnectionVars, Optional bForceReloadParam As Boolean = False)

        Try

            ' Only runs while testing mode is on. The line below can switch it off from the
            ' LIVE_MODE parameter but never on, so once off, later calls return at once.
            If Not clsTestingMode.TestingMode Then
                Exit Sub
            End If

            ' Val parses the leading number. For example, "1" gives 1, so testing mode becomes
            ' False; a missing or non-numeric value gives 0, which keeps testing mode on.
            clsTestingMode.TestingMode = Val(typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", ManageParameters.SearchParam_SortByTypes.Code, "LIVE_MODE").Value) = 0

            ' Email info
            Dim strTestEmailSender As String = ""
            Dim strTestEmailReceiver As String = ""

            strTestEmailSender = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ManageParameters.ReturnTypes.Code, "TEST_EMAIL_SENDER", ManageParameters.ReturnTypes.Value, False, False).Trim
            strTestEmailReceiver = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ManageParameters.ReturnTypes.Code, "TEST_EMAIL_RECEIVER", ManageParameters.ReturnTypes.Value, False, False).Trim

            ' The sender and receiver are replaced only when the parameter is non-blank, so blank
            ' values keep whatever addresses were already set.
            If strTestEmailSender <> "" Then
                clsTestingMode.Email.Sender = strTestEmailSender
            End If
            If strTestEmailReceiver <> "" Then
                clsTestingMode.Email.Receiver = strTestEmailReceiver
            End If

            ' SMS info
            clsTestingMode.SMSReceiver = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ManageParameters.ReturnTypes.Code, "TEST_SMS_RECEIVER", ManageParameters.ReturnTypes.Value, bForceReloadParam, False).Trim

            ' Server info
            Dim strServerInfoColour As String = ""
            ' Green is the fallback when the colour parameter is blank.
            Dim colServerInfo As System.Drawing.Color = Drawing.Color.Green
            strServerInfoColour = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ManageParameters.ReturnTypes.Code, "TEST_SERVER_INFO_COLOUR", ManageParameters.ReturnTypes.Value, False, False).Trim

            If strServerInfoColour <> "" Then
                colServerInfo = clsCommonFunctions.GetColour(strServerInfoColour, typConnection)
            End If

            clsTestingMode.ServerInfo.ServerInfoFontColour = colServerInfo
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Exits quietly when no connector or parameter store is attached, leaving margins unchanged.
    ''' </summary>
    Public Sub SetPrintingMargin(ByVal typConnection As clsConnectionVars)
        Try
            If IsNothing(typConnection.dbcConnector) Then Exit Sub
            If IsNothing(typConnection.prmParameters) Then Exit Sub

            Dim clsPrintingMargin As clsDefaultValueVar

            clsPrintingMargin = New clsDefaultValueVar(typConnection, "PRINTING_MARGIN")
            ' Val reads the leading digits, so "15mm" gives 15 and "abc" gives 0. Only values
            ' above zero replace the current margin, so 0 or a negative keeps the existing
            ' setting.
            Dim iLeft As Integer = CInt(Val(clsPrintingMargin.GetValue("LEFT", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            Dim iRight As Integer = CInt(Val(clsPrintingMargin.GetValue("RIGHT", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            Dim iTop As Integer = CInt(Val(clsPrintingMargin.GetValue("TOP", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            Dim iBottom As Integer = CInt(Val(clsPrintingMargin.GetValue("BOTTOM", clsDefaultValueVar.EnumReturnValue.DefaultValue)))

            If iLeft > 0 Then
                Print_Preview.PrintingMargin.Left = iLeft
            End If
            If iBottom > 0 Then
                Print_Preview.PrintingMargin.Bottom = iBottom
            End If
            If iRight > 0 Then
                Print_Preview.PrintingMargin.Right = iRight
            End If
            If iTop > 0 Then
                Print_Preview.PrintingMargin.Top = iTop
            End If

            Print_Preview.PrintingMargin.HideEmailAsButton = clsPrintingMargin.GetValue_HideValue("HIDE_EMAILAS_BUTTON")

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Sub


   Public Sub SetWinsockClient(ByVal wskClient As Winsock.Winsock, ByVal typConnection As clsConnectionVars)
      Try
         gwskClient = wskClient
      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try
   End Sub





   Public Structure SysInfoType
      Public CurrentLanguageCode As String
      Public CurrentLanguageDescription As String
      Public CurrentLanguageID As Integer
      Public DefaultLanguageID As Integer
      Public GlobalisationInfo As GlobalisationInfoType
      Public Languages As clsLanguage.TB_Language()
      Public MultiLingualDisplayOnly As Boolean
      Public ServerIP As String
      Public ServerPortNo As Integer
      Public ServerUserControlPortNo As Integer
      Public DatabaseCode As String
      Public ApplicationVersion As String
      Public SystemCurrentVersion As String
      Public LicenseExpireWarning As String
      Public LicensingMode As ICS_Enums.ICSLicensingMode
   End Structure

   Public Structure GlobalisationInfoType
      Public CultureInfoName As String
      Public FormatDateTimeInfo As System.Globalization.DateTimeFormatInfo
      Public FormatNumberInfo As System.Globalization.NumberFormatInfo
   End Structure

   ''' <summary>
   ''' Copies a Hashtable one level deeper than a plain copy. ICloneable values are copied through
   ''' their own Clone, and lists of the four numeric types are rebuilt as new lists, so changes to
   ''' the copy's lists don't reach the source. Any other value, and every key, is shared with the
   ''' source.
   ''' </summary>
   Public Function DeepClone(hstTable As Hashtable) As Hashtable
      Dim t = New Hashtable()

      For Each ent As DictionaryEntry In hstTable
         If TypeOf (ent.Value) Is ICloneable Then
            t.Add(ent.Key, CType(ent.Value, ICloneable).Clone())
         ElseIf TypeOf ent.Value Is List(Of Long) Then
            t.Add(ent.Key, DirectCast(ent.Value, List(Of Long)).Select(Function(x) x).ToList())
         ElseIf TypeOf ent.Value Is List(Of Integer) Then
            t.Add(ent.Key, DirectCast(ent.Value, List(Of Integer)).Select(Function(x) x).ToList())
         ElseIf TypeOf ent.Value Is List(Of Double) Then
            t.Add(ent.Key, DirectCast(ent.Value, List(Of Double)).Select(Function(x) x).ToList())
         ElseIf TypeOf ent.Value Is List(Of Decimal) Then
            t.Add(ent.Key, DirectCast(ent.Value, List(Of Decimal)).Select(Function(x) x).ToList())
         Else
            t.Add(ent.Key, ent.Value)
         End If
      Next

      Return t
   End Function


   Public Function GetDebugMode() As Boolean

      Dim sKey As String = "DEBUG"

      Try
         ' The match is exact and case-sensitive, so only "TRUE" turns debug mode on; "true" or a
         ' missing key gives False.
         If GetAppSetting(sKey) = "TRUE" Then
            Return True
         Else
            Return False
         End If

      Catch ex As Exception
         'Return a not-valid value: 
         Return False
      End Try

   End Function
   Public Function GetPath() As String

      Dim sKey As String = "DEBUG_PATH"

      Try
         Return GetAppSetting(sKey)
      Catch ex As Exception
         'Return a not-valid value: 
         Return String.Empty
      End Try

   End Function
   ''' <summary>
   ''' Reads appSettings from the config file that sits beside the executing assembly, using
   ''' CodeBase converted to a local path. A missing key and an empty value both return
   ''' String.Empty.
   ''' </summary>
   Public Function GetAppSetting(ByVal key As String) As String
      Dim config As System.Configuration.Configuration =
          ConfigurationManager.OpenExeConfiguration(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
      Dim setting As KeyValueConfigurationElement = config.AppSettings.Settings(key)
      If setting IsNot Nothing Then
         Dim value As String = setting.Value
         If Not String.IsNullOrEmpty(value) Then
            Return value
         End If
      End If
      Return String.Empty
   End Function
   ''' <summary>
   ''' Logging failures are swallowed so that a bad log path never breaks the caller.
   ''' </summary>
   Public Sub LogData(ByVal sData As String)
      Try
         If gDebugMode Then
            gLog.WriteLog(sData)
         End If
      Catch ex As Exception
      End Try
   End Sub

End Module
