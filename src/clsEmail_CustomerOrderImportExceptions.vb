' Queues an email about customer order import exceptions for a scheduled task, and later builds
' its attachment from a stored grid query. CreateEmail finds the task schedule named by the log
' line's RefID and loads and validates its template. It then splits the schedule's
' semicolon-separated recipient setting, and GetEmailLogLines fills the single log line and adds a
' pending address per recipient before the line is saved. The export type travels in NumField1 and
' the base file name in TextField3, which GetMailAttachment reads back to drive
' BuildExportDocument and then BuildExportXtraGrid. Failures go to the connection's error handler
' and end as False or an empty list.
Imports ICSGrid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports System.IO
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.XtraScheduler.Native
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Windows.Forms

Public Class clsEmail_CustomerOrderImportExceptions
    Implements IDisposable


    ''' <summary>
    ''' Returns what the save reports. It returns False, with nothing saved, when the schedule is
    ''' missing, the template fails validation, the recipient setting is blank, or an exception is
    ''' raised.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typTaskSchedule As New cls_TaskSchedule(typConnection, eTaskType.Send_CO_ImportExceptions)

            typTaskSchedule = clsTaskSchedule.GetTaskSchedule(typEmailLogLine.RefID, typConnection, True)
            ' A schedule that is not found gives an ID below 1; this is reported as critical with
            ' the RefID in the message, and nothing is queued.
            If typTaskSchedule.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_37", CStr(typEmailLogLine.RefID))), MsgBoxStyle.Critical)
                Exit Function
            End If

            ''Get_default email templates to send
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CustomerOrderImportExceptions, typTaskSchedule.ID, typConnection, False, 0)

            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then Exit Function

            Dim sRecipients As String = ""
            Dim typRecipients As List(Of String)

            sRecipients = typTaskSchedule.GetConfigValue("CO_IMPEXCEP_RECIPIENTS")
            ' A list of only blanks and separators returns False and queues nothing.
            If sRecipients.Replace(";", "").Trim = "" Then Exit Function

            typRecipients = New List(Of String)(sRecipients.Split(";"c))


            Return clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typTaskSchedule, typRecipients, typEmailTemplate,
                                                                          typEmailLogLine, typConnection), typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fills the passed log line in place and returns a list holding just that line, or an empty
    ''' list when every recipient is blank. If an exception occurs after the line is added, the line
    ''' is still returned with whatever addresses were added so far.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typTaskSchedule As cls_TaskSchedule,
                                          ByVal typRecipients As List(Of String),
                                          ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                          ByVal typEmailLogLine As cls_EmailLogLines,
                                          ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)


        Dim typEmailLogLines As New List(Of cls_EmailLogLines)

        Try
            If typRecipients.TrueForAll(Function(s) s.Trim = "") Then Return typEmailLogLines


            Dim sAttachmentType As String = ""
            Dim eAttachmentType As eEmailAttachFileType

            Dim htmReplacementVals As New Hashtable
            htmReplacementVals.Clear()
            ' <<REPORT_NAME>> is the only placeholder supplied, with an empty value, for the
            ' subject, body and file name below.
            htmReplacementVals.Add("<<REPORT_NAME>>", "")


            sAttachmentType = typTaskSchedule.GetConfigValue("CO_IMPEXCEP_ATTACHMENTTYPE")
            ' The schedule's attachment setting names a row of the EMAIL_ATTACH_FILE_TYPE
            ' parameter, and that row's NumField1 is the enum value. A value of none falls back to
            ' CSV, so a line reaching the save never asks for none.
            eAttachmentType = CType(CInt(clsParamVar.GetClass(typConnection, "EMAIL_ATTACH_FILE_TYPE", CType(1, ManageParameters.ReturnTypes), sAttachmentType, False).NumField1), eEmailAttachFileType)

            If eAttachmentType = eEmailAttachFileType.none Then
                eAttachmentType = eEmailAttachFileType.CSV
            End If

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.Subject = typEmailTemplate.Subject
            typEmailLogLine.Subject = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Subject, htmReplacementVals, typConnection)
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.Emailbody = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Emailbody, htmReplacementVals, True, typConnection)
            ' NumField1 and TextField3 carry the export type and the base file name to
            ' GetMailAttachment; BuildExportDocument adds the extension later.
            typEmailLogLine.NumField1 = eAttachmentType
            typEmailLogLine.TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htmReplacementVals, typConnection)

            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            ' The line joins the list before its addresses are added, so from here on the returned
            ' list has exactly one entry.
            typEmailLogLines.Add(typEmailLogLine)

            For Each sAddress As String In typRecipients
                If sAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(sAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, CType(4, ManageParameters.ReturnTypes), False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailLogLines

    End Function
    ''' <summary>
    ''' Builds at most one attachment. Only a line whose TypeID maps to the customer order import
    ''' exceptions run type gets one; any other type, or a failed export, returns an empty list.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)

        Dim attArray As List(Of System.Net.Mail.Attachment) = New List(Of System.Net.Mail.Attachment)
        Try
            Dim bCreateAttachment As Boolean = True
            Dim msStream As New MemoryStream
            Dim sGridName As String = ""
            Dim sFilename As String = ""
            Dim sContentType As String = ""

            '' ''Get the attchment type and the correct content type
            Select Case clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)

                Case EnumEmailLogDetailRunType.CustomerOrderImportExceptions
                    Dim eExportFileType As eEmailAttachFileType = CType(CInt(typEmailLogLines.NumField1), eEmailAttachFileType)
                    sGridName = "OutstandingCustomerOrderImportExceptions"
                    sFilename = typEmailLogLines.TextField3
                    ' BuildExportDocument fills sFilename and sContentType through ByRef. On
                    ' success the name gains the matching extension, e.g. TextField3 "Exceptions"
                    ' with CSV becomes "Exceptions.csv".
                    If BuildExportDocument(sGridName, eExportFileType, msStream, sFilename, sContentType, typConnection) = False Then Return attArray

                Case Else
                    bCreateAttachment = False
            End Select

            If bCreateAttachment Then
                Dim content As New System.Net.Mime.ContentType(sContentType)
                content.Name = sFilename
                ' Writing the export moves the stream position to its end. Rewinding makes the
                ' attachment read the whole document rather than nothing.
                msStream.Position = 0
                Dim oAttachment As New System.Net.Mail.Attachment(msStream, content)
                attArray.Add(oAttachment)
            End If

            System.GC.Collect()
            System.GC.Collect()


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return attArray

    End Function

    ''' <summary>
    ''' Runs the SQL stored for the named grid, loads the rows into a grid built in memory and
    ''' exports that grid into strStream. It returns False, leaving sAttachmentName unchanged, when
    ''' the stream is Nothing, no SQL is found, the query errors, no rows come back or the export
    ''' writes nothing.
    ''' </summary>
    Public Function BuildExportDocument(ByVal sGridName As String,
                                         ByVal eAttachmentType As eEmailAttachFileType,
                                         ByRef strStream As System.IO.MemoryStream,
                                         ByRef sAttachmentName As String,
                                         ByRef sContentType As String,
                                         ByVal typConnection As clsConnectionVars) As Boolean


        BuildExportDocument = False
        Try

            Dim sSQL As String = ""
            Dim sExt As String = String.Empty
            Dim ds As DataSet

            If strStream Is Nothing Then Exit Function

            ' The grid name is quoted through Str2SQL before going into the WHERE clause; an empty
            ' statement ends with False.
            sSQL = clsGridInfo.GetSQLStatement(" WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection).SQL_Statement
            If sSQL.Trim = "" Then Exit Function

            '' '' '' ''Get the attachment type
            Select Case eAttachmentType
                ' For a type not listed here, such as none, sExt stays empty and sContentType
                ' keeps its passed value. BuildExportXtraGrid then writes nothing for it.
                Case eEmailAttachFileType.CSV
                    sExt = ".csv"
                    sContentType = "text/plain; charset=us-ascii"

                Case eEmailAttachFileType.TXT
                    sExt = ".txt"
                    sContentType = "text/plain; charset=us-ascii"

                Case eEmailAttachFileType.XLS
                    sExt = ".xls"
                    sContentType = "application/xls"

                Case eEmailAttachFileType.XLSX
                    sExt = ".xlsx"
                    sContentType = "application/xlsx"

                Case eEmailAttachFileType.HTML
                    sExt = ".html"
                    sContentType = "application/html"

                Case eEmailAttachFileType.RTF
                    sExt = ".rtf"
                    sContentType = "application/rtf"

                Case eEmailAttachFileType.PDF
                    sExt = ".pdf"
                    sContentType = "application/pdf"

            End Select

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A query error is reported with the connector's last exception. An empty result
            ' (True) returns False without a message, so no attachment is made when the query
            ' finds no rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, "Error creating Dataset" & typConnection.dbcConnector.GetErrorException.ToString, MsgBoxStyle.Critical)
                    Exit Function

                Case DBConnector.TrueFalseErrorType.True
                    Exit Function

            End Select

            ' The grid is never placed on a form, so it is given its own BindingContext for the
            ' DataSource binding. ForceInitialize then creates the columns before BestFitColumns
            ' sizes them.
            Dim grd As New XtraDBGrid
            Dim vw As New XtraDBGridView(grd)
            grd.Name = "Grid1"
            grd.DataSource = ds.Tables(0)
            grd.MainView = vw
            grd.BindingContext = New BindingContext
            grd.ForceInitialize()

            vw.Name = "GridView1"
            ' With auto width off, BestFitColumns sizes each column to its content instead of
            ' squeezing every column into the grid's width.
            vw.OptionsView.ColumnAutoWidth = False
            vw.BestFitColumns()

            vw.OptionsPrint.PrintFooter = False
            vw.OptionsPrint.PrintDetails = True
            vw.OptionsPrint.ExpandAllDetails = True
            vw.RefreshData()

            BuildExportDocument = BuildExportXtraGrid(typConnection, grd, eAttachmentType, strStream)
            grd.Dispose()
            vw.Dispose()

            If BuildExportDocument Then
                ' The name is trimmed before the extension is added, e.g. "Exceptions " with PDF
                ' gives "Exceptions.pdf".
                sAttachmentName = sAttachmentName.Trim & sExt
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            BuildExportDocument = False
        End Try

    End Function

    ''' <summary>
    ''' Writes the grid's main view into strStream in the requested format and returns True only
    ''' when the stream ends up non-empty. A main view that is not an XtraDBGridView makes the cast
    ''' fail, which is reported and returns False.
    ''' </summary>
    Public Function BuildExportXtraGrid(ByVal typConnection As clsConnectionVars,
                                    ByVal grdGrid As DevExpress.XtraGrid.GridControl,
                                    ByVal eAttachType As eEmailAttachFileType,
                                    ByRef strStream As System.IO.MemoryStream) As Boolean

        BuildExportXtraGrid = False
        Try

            If grdGrid Is Nothing Then Exit Function

            Dim Vw As ICSGrid.XtraDBGridView = DirectCast(grdGrid.MainView, ICSGrid.XtraDBGridView)

            Select Case eAttachType

                ' CSV exports cell text as displayed, comma-separated, and quotes any string that
                ' contains the separator. TXT below does the same with a tab.
                Case eEmailAttachFileType.CSV
                    Dim options As New DevExpress.XtraPrinting.TextExportOptions
                    options.QuoteStringsWithSeparators = True
                    options.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    options.Separator = ","
                    Vw.ExportToText(strStream, options)

                Case eEmailAttachFileType.TXT
                    Dim options As New DevExpress.XtraPrinting.TextExportOptions
                    options.QuoteStringsWithSeparators = True
                    options.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    options.Separator = ControlChars.Tab

                    Vw.ExportToText(strStream, options)

                Case eEmailAttachFileType.XLS
                    Vw.ExportToXls(strStream)

                Case eEmailAttachFileType.XLSX
                    Vw.ExportToXlsx(strStream)

                Case eEmailAttachFileType.HTML
                    Vw.ExportToHtml(strStream)

                Case eEmailAttachFileType.RTF
                    Vw.ExportToRtf(strStream)

                Case eEmailAttachFileType.PDF
                    Vw.ExportToPdf(strStream)

            End Select

            ' This checks the stream's total length, so bytes already in the stream before the
            ' call also count toward True.
            BuildExportXtraGrid = strStream.Length > 0

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            BuildExportXtraGrid = False
        End Try

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls


    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The class holds nothing to release, so both branches are empty and the flag only records
        ' that Dispose has run.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
