' Prints files by routing them on their extension, and moves the system default printer when the
' print path cannot name a printer directly. PrintFile checks that the file exists and dispatches
' to a per-type routine. The document and PDF routines make the requested printer the default
' through SetDefaultPrinter, launch the shell "print" verb, then restore the previous default on
' success and on error. PrintPDFFromServer instead passes the printer name to an external
' executable on its command line, so it leaves the default printer untouched. Errors go to the
' connection's error handler rather than to the caller.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports iTextSharp.text.pdf
Imports System.Reflection


Public Class clsFilePrinting

#Region "Public Functions"

    Public Shared Function IsFileImage(ByVal sFileName As String, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' Comparison is case-insensitive because the extension is lowered, so "PHOTO.JPG"
            ' counts as an image. A name without an extension yields an empty string and falls to
            ' False, while a null name makes ToLower throw, which is reported and also ends in
            ' False.
            Dim sExtension As String = Path.GetExtension(sFileName).ToLower
            Select Case sExtension
                Case ".jpg", ".jpe", ".jpeg", ".gif", ".bmp", ".tif", ".tiff", ".png", ".wmf", ".emf"
                    Return True
                Case Else
                    Return False
            End Select
        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Sub PrintFile(ByVal sFileName As String, ByVal pstPrintSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars)
        Try
            ' A missing file is ignored silently, and an extension outside these lists also does
            ' nothing.
            If Not File.Exists(sFileName) Then Exit Sub
            Select Case Path.GetExtension(sFileName).ToLower
                Case ".doc", ".docx", ".txt", ".htm", ".html"
                    PrintDocument(sFileName, pstPrintSettings, typConnection)
                Case ".pdf"
                    PrintPDF(sFileName, pstPrintSettings, typConnection)
                Case ".jpg", ".jpe", ".jpeg", ".gif", ".bmp", ".tif", ".tiff", ".png", ".wmf", ".emf"
                    PrintImage(sFileName, pstPrintSettings, typConnection)
            End Select
        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region "Private Functions"

    Private Shared Sub PrintDocument(ByVal sFileName As String, ByVal pstPrintSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars)
        Dim sCurrentPrintersDefault As String = ""
        Try
            Dim procProcess As New Process()
            '   SETS A PRINTER
            If Not pstPrintSettings.IsDefaultPrinter Then
                Dim stCurrentPrintersDefault As New Drawing.Printing.PrinterSettings()
                sCurrentPrintersDefault = stCurrentPrintersDefault.PrinterName
                SetDefaultPrinter(pstPrintSettings.PrinterName)

            End If
            '   SENDS  PRINT COMMAND
            procProcess.StartInfo.CreateNoWindow = False
            procProcess.StartInfo.Verb = "print"
            procProcess.StartInfo.FileName = sFileName

            procProcess.StartInfo.Arguments = pstPrintSettings.PrinterName

            procProcess.Start()
            ' Waits with no limit, so the default printer is restored only after the associated
            ' application exits.
            procProcess.WaitForExit()

            procProcess.Close()
            If sCurrentPrintersDefault <> "" Then
                SetDefaultPrinter(sCurrentPrintersDefault)

            End If
        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
            ' Restores the default here too, so a failure after the swap does not leave the user's
            ' default printer changed.
            If sCurrentPrintersDefault <> "" Then
                SetDefaultPrinter(sCurrentPrintersDefault)
            End If
        End Try
    End Sub

    Private Shared Sub PrintPDF(ByVal sFileName As String, ByVal pstPrintSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars)
        Dim sCurrentPrintersDefault As String = ""
        Try
            Dim defaultValueVar As New clsDefaultValueVar(typConnection, "PRINTING")
            ' The setting is read in seconds and converted to milliseconds, for example "5" gives
            ' 5000. Val returns 0 for an empty or non-numeric value, which selects the 4000 ms
            ' fallback.
            Dim lTimeOut As Long = Val(defaultValueVar.GetValue("PDF_PRINT_TIMEOUT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lTimeOut = 0 Then
                lTimeOut = 4000
            Else
                lTimeOut = lTimeOut * 1000
            End If
            Dim procProcess As New Process()
            '   SETS A PRINTER
            If Not pstPrintSettings.IsDefaultPrinter Then
                Dim stCurrentPrintersDefault As New Drawing.Printing.PrinterSettings()
                sCurrentPrintersDefault = stCurrentPrintersDefault.PrinterName
                SetDefaultPrinter(pstPrintSettings.PrinterName)
            End If


            procProcess.StartInfo.CreateNoWindow = False
            procProcess.StartInfo.Verb = "print"
            procProcess.StartInfo.FileName = sFileName
            procProcess.StartInfo.Arguments = """" & pstPrintSettings.PrinterName & """"

            procProcess.Start()
            procProcess.WaitForExit(lTimeOut)
            Dim dtmTimeOut As Date = Now
            Try
                ' Busy-waits two more seconds after the timed wait, then asks the viewer window to
                ' close. Failures of that close are swallowed so the cleanup below still runs.
                Do While Now < dtmTimeOut.AddSeconds(2)
                Loop
                procProcess.CloseMainWindow()
            Catch eError As Exception
            End Try
            procProcess.Close()
            '   Kill ACROBAT in case it still exists
            FindAndKillProcess("AcroRd32", typConnection)
            If sCurrentPrintersDefault <> "" Then
                SetDefaultPrinter(sCurrentPrintersDefault)
            End If
        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
            If sCurrentPrintersDefault <> "" Then
                SetDefaultPrinter(sCurrentPrintersDefault)
            End If

        End Try
    End Sub
    Public Shared Sub PrintPDFFromServer(ByVal sFileName As String, ByVal pstPrintSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars)
        Dim sExternalAppPath As String
        Try
            Dim procProcess As New Process()
            ' The executable must sit in the application's own folder. When it is absent, the
            ' problem is logged and nothing is printed.
            sExternalAppPath = My.Application.Info.DirectoryPath & "\SumatraPDF.exe"
            If Not System.IO.File.Exists(sExternalAppPath) Then
                typConnection.chlHandler.LogError("SumatraPDF.exe not found", typConnection.chlHandler.GetMLMessage("clsFilePrinting_1", {My.Application.Info.DirectoryPath}))
                Exit Sub
            End If

            procProcess.StartInfo.CreateNoWindow = True
            procProcess.StartInfo.Verb = "print"
            procProcess.StartInfo.FileName = sExternalAppPath
            ' Placeholder {1} is the printer and {0} the file, so printer "P1" and file "C:\a.pdf"
            ' give -print-to "P1" "C:\a.pdf".
            procProcess.StartInfo.Arguments = String.Format("-print-to ""{1}"" ""{0}"" ", sFileName, pstPrintSettings.PrinterName)

            procProcess.StartInfo.UseShellExecute = False
            procProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            procProcess.Start()

            ' Waits at most two seconds for the process, then spins three more seconds before
            ' asking it to close.
            If Not procProcess.HasExited Then
                procProcess.WaitForExit(2000)
            End If
            Dim dtmTimeOut As Date = Now
            Try
                Do While Now < dtmTimeOut.AddSeconds(3)
                Loop
                procProcess.CloseMainWindow()
            Catch eError As Exception
            End Try
            procProcess.Close()

        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only processes in the caller's logon session are considered, so other users' processes are
    ''' left alone. The name match is a case-sensitive prefix test, and only the first match is
    ''' killed. It returns True after a kill, or Nothing when nothing matched or an error was
    ''' reported.
    ''' </summary>
    Public Shared Function FindAndKillProcess(ByVal sName As String, ByVal typConnection As clsConnectionVars) As Object
        Try
            Dim currentProcess As Process = Process.GetCurrentProcess()
            Dim currentSessionId As Long = currentProcess.SessionId
            Dim allProcesses As Process() = Process.GetProcesses()

            For Each procItem As Process In allProcesses
                If procItem.SessionId = currentSessionId Then
                    If procItem.ProcessName.StartsWith(sName) Then
                        procItem.Kill()
                        Return True
                    End If
                End If
            Next


        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function


    Private Shared Sub PrintImage(ByVal sFileName As String, ByVal pstPrintSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars)
        Try
            Dim hshPrinters As New Hashtable

        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function SetDefaultPrinter(ByVal PrinterName As String) As Boolean

        Dim objPrinter As Management.ManagementObject

        Try
            ' Enumerates printers through WMI and invokes the WMI SetDefaultPrinter method on the
            ' first name that matches case-insensitively. It returns False when no printer
            ' matches, and also on any exception, without reporting it.
            Dim objPrinters As New Management.ManagementObjectSearcher("Select * from Win32_Printer")

            Dim colPrinters As Management.ManagementObjectCollection = objPrinters.Get()

            For Each objPrinter In colPrinters
                If objPrinter.Item("name").ToString.ToLower = PrinterName.ToLower Then
                    objPrinter.InvokeMethod("SetDefaultPrinter", Nothing)
                    Return True
                End If
            Next
        Catch
            Return False
        End Try
        Return False
    End Function

#End Region

End Class
