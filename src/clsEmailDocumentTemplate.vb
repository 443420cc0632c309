' Stores, looks up and renders email templates. A template is a row in the EmailTemplate table
' plus RTF and HTML bodies kept as files named after the row's ID in the configured email-template
' directory. Every lookup builds its query with GetSQL_EmailTemplate and hands the dataset to
' Populate_EmailTemplate, which maps one row onto a cls_EmailDocumentTemplate; callers read an ID
' below 1 on the result as "no template". The rendering methods load the template RTF into an
' off-screen RichEditControl and bind it to a DataView. They build that DataView by substituting
' %Token% placeholders into SQL text stored in SQL_Statements, then copy the merged RTF, HTML and
' plain text back into the template object. Exceptions are caught in every method, reported
' through typConnection.chlHandler, and the method then falls through to its return. The one piece
' of shared state is the cached fax telephone type ID in _lFaxTypeID.
#Region " Imports "

Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports clsConnectionVars = DBStructure.clsConnectionVars
Imports DevExpress.XtraRichEdit

#End Region

''' <summary>
''' Every member that does work is Shared, so callers use the class without an instance; the
''' IDisposable part has nothing to release and only tracks a disposed flag.
''' </summary>
Public Class clsEmailDocumentTemplate
    Implements IDisposable

#Region " Variables- "

    ''' <summary>
    ''' Cached parameter ID of the TELEPHONE_TYPE entry whose NumField1 is 1, shared by all callers
    ''' for the life of the process. Zero means "not looked up yet", so GetDebtorFields,
    ''' GetDebtorFields_CreditNotes, GetDebtorFields_Statement, GetDepotFields and GetWebUserFields
    ''' each fill it on first use. GetConsignment reads it without filling it, so it sees whatever
    ''' an earlier call left, possibly 0.
    ''' </summary>
    Private Shared _lFaxTypeID As Long

#End Region

#Region " Properties- "
#End Region

#Region " Methods- "

#Region " CRUD "

#Region " Populate Object "
    ''' <summary>
    ''' Populate the object.
    ''' </summary>
    ''' <param name="dtsDataset">A dataset.</param>
    ''' <param name="typConnection">Type, connection variables</param>
    ''' <param name="lRow">A specific row.</param>
    ''' <returns>Object of Type.</returns>
    Public Shared Function Populate_EmailTemplate(ByVal dtsDataset As DataSet, _
                         ByVal typConnection As clsConnectionVars, _
                         Optional ByVal lRow As Long = 0) As cls_EmailDocumentTemplate

        ' Created before the Try so the error, empty-dataset and exception paths all still return
        ' an object; callers detect "nothing loaded" by its ID rather than by Nothing.
        Dim popEmailTemplate As New cls_EmailDocumentTemplate

        Try

            ' DatasetIsEmpty answers with three states: Error when the query failed, True when
            ' there is no row to read, and False when rows exist. Only the False branch touches
            ' the data.
            Dim trueFalseEmptyDataset As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If trueFalseEmptyDataset = TrueFalseErrorType.Error Then
                With typConnection
                    .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            .dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)
                End With
            ElseIf trueFalseEmptyDataset = TrueFalseErrorType.True Then
                'Do nothing.
            Else
                ' lRow defaults to 0, so the first row is read. GetEmailTemplate_Debtor depends on
                ' this: it orders user-specific templates first, so row 0 is the user's own
                ' template when one exists. An lRow past the end throws, and the catch returns the
                ' object with whatever fields were already filled.
                With dtsDataset.Tables(0).Rows(lRow)

                    ' Columns read without ToString are converted straight to the property types,
                    ' so a DBNull in any of them raises an exception. That lands in the catch, and
                    ' the fields set before it are kept. Text columns use ToString, which turns
                    ' DBNull into an empty string.
                    popEmailTemplate.ID = .Item("ID")
                    popEmailTemplate.TemplateName = .Item("TemplateName").ToString
                    popEmailTemplate.TemplateForID = .Item("TemplateForID")
                    popEmailTemplate.Sender = .Item("Sender").ToString
                    popEmailTemplate.ReceiverEmailTypeID = .Item("ReceiverEmailTypeID")
                    popEmailTemplate.SenderEmailTypeID = .Item("SenderEmailTypeID")
                    popEmailTemplate.CCEmail = .Item("CCEmail").ToString
                    popEmailTemplate.BCCEmail = .Item("BCCEmail").ToString
                    popEmailTemplate.ReplyTo = .Item("ReplyTo").ToString
                    popEmailTemplate.Subject = .Item("Subject").ToString

                    ' LastUpdated and CreateDate may be NULL in the table; when they are, the
                    ' properties keep their default values instead of failing the conversion.
                    If IsDBNull(.Item("LastUpdated")) = False Then
                        popEmailTemplate.LastUpdated = .Item("LastUpdated")
                    End If

                    popEmailTemplate.LastUserID = .Item("LastUserID")
                    popEmailTemplate.Note = .Item("Note").ToString
                    popEmailTemplate.CreateByID = .Item("CreateByID")


                    If IsDBNull(.Item("CreateDate")) = False Then
                        popEmailTemplate.CreateDate = .Item("CreateDate")
                    End If

                    popEmailTemplate.Filename = .Item("Filename").ToString
                    ' Active, ShowSaveAsFlag, TemplateUserID and the UseSender flags come back
                    ' unconverted from the row, so the SELECT must supply non-null values for
                    ' them.
                    popEmailTemplate.Active = .Item("Active")
                    popEmailTemplate.DefaultPath = .Item("DefaultPath").ToString
                    popEmailTemplate.ShowSaveAsDialog = .Item("ShowSaveAsFlag")
                    popEmailTemplate.TemplateUserID = .Item("TemplateUserID")
                    popEmailTemplate.UseSender = .Item("UseSender")
                    popEmailTemplate.UseSenderCC = .Item("UseSenderCC")
                    popEmailTemplate.UseSenderBCC = .Item("UseSenderBCC")
                    popEmailTemplate.SendAsOneEmail = .Item("SendAsOneEmail")

                    '' Reference Type 
                    popEmailTemplate._SenderReferenceTypeID = .Item("SenderReferenceTypeID")
                    popEmailTemplate._SenderReferenceTypeCode = .Item("SenderReferenceTypeCode")
                    popEmailTemplate._SenderReferenceTypeDescription = .Item("SenderReferenceTypeDescription")
                    popEmailTemplate._SenderReferenceTypeeNum = .Item("SenderReferenceTypeeNum")

                    ' The sender and receiver reference-type columns come from left joins wrapped
                    ' in isNull in GetSQL_EmailTemplate. A template whose type has no matching
                    ' Param row therefore gets 0, an empty string or '0' here instead of DBNull.
                    popEmailTemplate._ReceiverReferenceTypeID = .Item("ReceiverReferenceTypeID")
                    popEmailTemplate._ReceiverReferenceTypeCode = .Item("ReceiverReferenceTypeCode")
                    popEmailTemplate._ReceiverReferenceTypeDescription = .Item("ReceiverReferenceTypeDescription")
                    popEmailTemplate._ReceiverReferenceTypeeNum = .Item("ReceiverReferenceTypeeNum")
                    ' This is the SQL text of the SQL_Statements row joined through the type
                    ' parameter's numfield4 (empty when there is none).
                    ' GetDocumentSendersEmailAddress later runs it to find the sender for a given
                    ' document.
                    popEmailTemplate._SQLGetDocumentSenderID = .Item("SQLGetDocumentSenderID")

                End With

            End If

        Catch Ex As Exception
            ' Any conversion or indexing failure above ends here; the partly filled object is
            ' still returned at the end.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        ' The caller gets a blank object for an empty dataset and a populated one otherwise; an ID
        ' below 1 is the conventional "not found" signal used across this class.
        Return popEmailTemplate

    End Function

#End Region

#Region " Update "

    ''' <summary>
    ''' Update email template record.
    ''' </summary>
    ''' <param name="typEmailTemplate">Type</param>
    ''' <param name="typConnection">Type, connection variables.</param>
    ''' <returns>True/False.</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateEmailTemplate(ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                   ByVal typConnection As clsConnectionVars) As Boolean

        ' Used to store result.
        Dim bResult As Boolean = False

        ' The SQL text comes from GetSQL_Update_EmailTemplate. That function returns an empty
        ' string when TemplateName is blank, and the "EXEC LogCriticalError" call when building
        ' the statement threw.
        Try

            ' SQL Statement.
            Dim sSQL As String = ""

            ' Get SQL.
            sSQL = GetSQL_Update_EmailTemplate(typEmailTemplate, typConnection)

            ' Execute SQL update.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A False from ExecSQL is reported using the connector's stored exception, and the
            ' False is passed back to the caller unchanged.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, _
                                        MsgBoxStyle.Critical)

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return bResult

    End Function

#End Region

#Region " Insert "

    ''' <summary>
    ''' Insert record.
    ''' </summary>
    ''' <param name="typEmailTemplate">Type</param>
    ''' <param name="typConnection">Type, connection variables.</param>
    ''' <returns>True/False.</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertEmailTemplate(ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                               ByVal typConnection As clsConnectionVars) As Boolean

        ' Used to store result.
        Dim bResult As Boolean = False

        ' The insert follows the same steps as the update: build the statement, execute it, report
        ' a failure. It adds one more step on success.
        Try

            ' SQL
            Dim sSQL As String = ""

            ' Get SQL.
            sSQL = GetSQL_Insert_EmailTemplate(typEmailTemplate, typConnection)

            ' Execute SQL
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            ' On success the new key is read from the connector's Identity right after ExecSQL and
            ' written into the caller's object. The same instance can then be updated or deleted
            ' by ID without a reload.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, _
                                        MsgBoxStyle.Critical)
            Else
                ' Set ID
                typEmailTemplate.ID = typConnection.dbcConnector.Identity

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return bResult

    End Function

#End Region

    ''' <summary>
    ''' Builds one INSERT for EmailTemplate from the object's properties. It returns an empty string
    ''' when TemplateName is blank, and the LogCriticalError call when building fails.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_EmailTemplate(ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                     ByVal typConnection As clsConnectionVars) As String

        ' Setting the result to empty first means the early Exit Function below returns an empty
        ' statement rather than Nothing.
        GetSQL_Insert_EmailTemplate = ""

        Dim sReturn As String = ""

        Try

            With typEmailTemplate

                ' A blank TemplateName is rejected before any SQL is built. The message goes
                ' through Err_Handler, and the caller receives an empty string.
                If .TemplateName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[TemplateName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                ' The column list and the VALUES list are built in the same order; adding or
                ' moving a column means changing both lists at the same position.
                sReturn = " INSERT INTO [EmailTemplate] "
                sReturn &= " ( "
                sReturn &= "  [TemplateName] "
                sReturn &= ", [TemplateForID] "
                sReturn &= ", [Sender] "
                sReturn &= ", [ReceiverEmailTypeID] "
                sReturn &= ", [SenderEmailTypeID] "
                sReturn &= ", [CCEmail] "
                sReturn &= ", [BCCEmail] "
                sReturn &= ", [ReplyTo] "
                sReturn &= ", [Subject] "
                sReturn &= ", [LastUpdated] "
                sReturn &= ", [LastUserID] "
                sReturn &= ", [Note] "
                sReturn &= ", [CreateByID] "
                sReturn &= ", [CreateDate] "
                sReturn &= ", [Filename] "
                sReturn &= ", [DefaultPath] "
                sReturn &= ", [ShowSaveAsFlag] "
                sReturn &= ", [Active] "
                sReturn &= ", [TemplateUserID] "
                sReturn &= ", [UseSender] "
                sReturn &= ", [UseSenderCC] "
                sReturn &= ", [UseSenderBCC] "
                sReturn &= ", [SendAsOneEmail] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                ' Text values pass through Str2SQL before being concatenated. Numeric and flag
                ' properties are concatenated as they are, so they must already be values the
                ' database accepts in that column.
                sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.TemplateName)
                sReturn &= ", " & .TemplateForID
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Sender)
                sReturn &= ", " & .ReceiverEmailTypeID
                sReturn &= ", " & .SenderEmailTypeID
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.CCEmail)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.BCCEmail)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ReplyTo)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Subject)
                ' LastUpdated and CreateDate are filled by the server's getdate(), so the dates
                ' held on the object are ignored on insert.
                sReturn &= ", getdate() "
                sReturn &= ", " & .LastUserID
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Note)
                sReturn &= ", " & .CreateByID
                sReturn &= ", getdate() "
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Filename)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.DefaultPath)
                sReturn &= ", " & .ShowSaveAsDialog
                sReturn &= ", " & .Active
                sReturn &= ", " & .TemplateUserID
                sReturn &= ", " & .UseSender
                sReturn &= ", " & .UseSenderCC
                sReturn &= ", " & .UseSenderBCC
                sReturn &= ", " & .SendAsOneEmail
                sReturn &= " ) "
            End With

        Catch Ex As Exception
            ' When building fails, the returned text calls the LogCriticalError procedure with
            ' this method's name. Whatever executes the result then logs the failure instead of
            ' inserting a row.
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_Insert_EmailTemplate = sReturn

    End Function

    ''' <summary>
    ''' Builds the UPDATE for one EmailTemplate row keyed on the object's ID, with the same
    ''' empty-name and failure results as the insert builder.
    ''' </summary>
    Friend Shared Function GetSQL_Update_EmailTemplate(ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                      ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_EmailTemplate = ""

        Dim sReturn As String = ""

        Try

            With typEmailTemplate

                ' The same blank-name rule as the insert, so a template cannot be renamed to an
                ' empty name through this path.
                If .TemplateName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[TemplateName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                sReturn = " UPDATE [EmailTemplate] "
                sReturn &= " SET "
                ' CreateByID and CreateDate are absent from the SET list, so an update keeps the
                ' original creation data while LastUpdated moves to the server time.
                sReturn &= "  [TemplateName] = " & typConnection.dbcConnector.Str2SQL(.TemplateName)
                sReturn &= ", [TemplateForID] = " & .TemplateForID
                sReturn &= ", [Sender] = " & typConnection.dbcConnector.Str2SQL(.Sender)
                sReturn &= ", [ReceiverEmailTypeID] = " & .ReceiverEmailTypeID
                sReturn &= ", [SenderEmailTypeID] = " & .SenderEmailTypeID
                sReturn &= ", [CCEmail] = " & typConnection.dbcConnector.Str2SQL(.CCEmail)
                sReturn &= ", [BCCEmail] = " & typConnection.dbcConnector.Str2SQL(.BCCEmail)
                sReturn &= ", [ReplyTo] = " & typConnection.dbcConnector.Str2SQL(.ReplyTo)
                sReturn &= ", [Subject] = " & typConnection.dbcConnector.Str2SQL(.Subject)
                ' The server clock stamps every update, regardless of the LastUpdated value
                ' carried on the object.
                sReturn &= ", [LastUpdated] = getdate() "
                sReturn &= ", [LastUserID] = " & .LastUserID
                sReturn &= ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                sReturn &= ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
                sReturn &= ", [DefaultPath] = " & typConnection.dbcConnector.Str2SQL(.DefaultPath)
                sReturn &= ", [ShowSaveAsFlag] = " & .ShowSaveAsDialog
                sReturn &= ", [Active] = " & .Active
                sReturn &= ", [TemplateUserID] = " & .TemplateUserID
                sReturn &= ", [UseSender] = " & .UseSender
                sReturn &= ", [UseSenderCC] = " & .UseSenderCC
                sReturn &= ", [UseSenderBCC] = " & .UseSenderBCC
                sReturn &= ", [SendAsOneEmail] = " & .SendAsOneEmail
                ' The row is chosen only by ID. An object whose ID is still 0, for example one
                ' never inserted, matches no row, because lookups in this class treat IDs below 1
                ' as absent.
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID
            End With

        Catch Ex As Exception
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_Update_EmailTemplate = sReturn

    End Function

    ''' <summary>
    ''' Builds a DELETE that removes the single row whose ID matches the object; no other column is
    ''' checked.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_EmailTemplate(ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                                       ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_EmailTemplate = ""

        Dim sReturn As String = ""

        Try

            sReturn = " DELETE [EmailTemplate] "
            sReturn &= " WHERE "
            ' The ID is concatenated as a number, so an object with ID 0 produces a statement that
            ' matches no row.
            sReturn &= " [ID] = " & typEmailTemplate.ID

        Catch Ex As Exception
            ' The failure text matches the other builders, so callers can execute whatever string
            ' comes back.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_Delete_EmailTemplate = sReturn

    End Function

#End Region

    ''' <summary>
    ''' This method will be used to get template from email type
    ''' </summary>
    ''' <param name="eType"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmailTemplate(ByVal eType As EnumEmailAndExportType, _
                               ByVal typConnection As clsConnectionVars) As cls_EmailDocumentTemplate

        ' This blank object is what the early Exit Function paths and the exception path return;
        ' only the fully loaded path returns emailTemplate.
        GetEmailTemplate = New cls_EmailDocumentTemplate

        Try


            Dim sSQL As String = ""
            Dim sCondition As String = ""

            Dim lExportMailTypeID As Long
            Dim fileStruc As SystemPublicInterface.cls_FileStructure

            Dim sTemplateContentRTFPath As String = ""
            Dim sTemplateContentHTMLPath As String = ""

            Dim emailTemplate As New cls_EmailDocumentTemplate
            ' The RTF and HTML file names are appended directly to this directory path below, so
            ' the configured path has to end with its separator.
            Dim sRTFFilePath As String = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection)

            ' Get default template for letter.
            lExportMailTypeID = Val(clsEmailAndExportTypeVar.GetValue(eType, typConnection, ReturnTypes.ID))
            ' The ID for the type arrives as text, and Val turns a blank or non-numeric value into
            ' 0. Any value below 1 means the type is not configured, and the blank template is
            ' returned.
            If lExportMailTypeID < 1 Then Exit Function

            ' Only active templates for the type are considered, with no user filter. If several
            ' are active, Populate_EmailTemplate takes whichever row the server returns first.
            sCondition = " where Active = " & 1 & " and TemplateForID = " & lExportMailTypeID
            sSQL = GetSQL_EmailTemplate(typConnection, sCondition)
            ' The dataset is passed straight into Populate_EmailTemplate, which reports a failed
            ' query itself and returns a blank object.
            emailTemplate = Populate_EmailTemplate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' A template row must exist before any file is read, because the file names are built
            ' from its ID.
            If emailTemplate.ID < 1 Then
                Exit Function
            End If

            sTemplateContentRTFPath = sRTFFilePath
            sTemplateContentHTMLPath = sRTFFilePath

            ' An empty directory setting would turn the file names into bare "ID.rtf" paths, so it
            ' is logged and the blank template returned.
            If sTemplateContentRTFPath.Length = 0 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "RTF Path Is Not Correct !")
                Exit Function
            End If

            ' For example, a directory of "Templates\" and template ID 12 give "Templates\12.rtf"
            ' here and "Templates\12.html" on the next line.
            sTemplateContentRTFPath &= emailTemplate.ID & ".rtf"
            sTemplateContentHTMLPath &= emailTemplate.ID & ".html"

            'Load Email Template RTF 

            fileStruc = typConnection.chlHandler.ServerInterface.GetFile(sTemplateContentRTFPath)

            ' A missing file leaves FileContent empty, and that body is skipped. A template can
            ' therefore return with only one of its RTF and HTML bodies filled.
            If Not IsNothing(fileStruc.FileContent) Then
                ' The file bytes are decoded as UTF-8 and placed at the start of the content
                ' buffer.
                emailTemplate._TemplateContent_RTF.Insert(0, System.Text.Encoding.UTF8.GetString(fileStruc.FileContent))
            End If

            'Load Email Template HTML 
            fileStruc = typConnection.chlHandler.ServerInterface.GetFile(sTemplateContentHTMLPath)

            If Not IsNothing(fileStruc.FileContent) Then
                emailTemplate._TemplateContent_HTML.Insert(0, System.Text.Encoding.UTF8.GetString(fileStruc.FileContent))
            End If

            ' Only this path returns the loaded template; the Return makes the function value set
            ' at the top irrelevant here.
            Return emailTemplate

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This method will be used to get template from email type (Debtor)
    ''' </summary>
    ''' <param name="lReferenceID"></param>
    ''' <param name="eTemplateType"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmailTemplate_Debtor(ByVal lReferenceID As Long, ByVal eTemplateType As EnumEmailAndExportType, _
                                                   ByVal typConnection As clsConnectionVars, Optional ByVal lUserID As Long = 0) As cls_EmailDocumentTemplate

        ' Returned by every early exit and by the exception path, so callers must check ID before
        ' using the content.
        GetEmailTemplate_Debtor = New cls_EmailDocumentTemplate

        Try


            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim dtsEmailContentTemplate As DataSet

            Dim lExportMailTypeID As Long
            Dim fileStruc As SystemPublicInterface.cls_FileStructure

            Dim sTemplateContentRTFPath As String = ""
            Dim sTemplateContentHTMLPath As String = ""

            Dim emailTemplate As New cls_EmailDocumentTemplate
            Dim dvDebtor As DataView = Nothing
            Dim hstExportFields As New Hashtable
            Dim hstInfoCompanyFields As New Hashtable

            Dim msRTF As New MemoryStream
            Dim sGLPeriodID As String = ""
            Dim riReportInterface As New DevExpress.XtraRichEdit.RichEditControl
            ' The same directory-plus-ID file naming as GetEmailTemplate is used further down; the
            ' path must end with a separator.
            Dim sRTFFilePath As String = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection)

            ' Get default template for letter.
            lExportMailTypeID = Val(clsEmailAndExportTypeVar.GetValue(eTemplateType, typConnection, ReturnTypes.ID))
            ' Val of a blank type value is 0, which stops here with the blank template.
            If lExportMailTypeID < 1 Then Exit Function

            sCondition = " where Active = " & 1 & " and TemplateForID = " & lExportMailTypeID

            ' With a user given, the user's own template and the shared ones (TemplateUserID 0)
            ' are both allowed. Sorting TemplateUserID descending puts the user's row first, and
            ' Populate_EmailTemplate reads row 0. For example, user 7 with rows for users 7 and 0
            ' gets the user-7 template. Without a user, no ordering is applied.
            If lUserID > 0 Then
                sCondition &= " AND (TemplateUserID = " & lUserID & " OR TemplateUserID = 0) "
                sCondition &= " ORDER BY TemplateUserID DESC "
            End If

            ' The condition string carries both the WHERE and the optional ORDER BY.
            ' GetSQL_EmailTemplate appends it after its derived table, which is why an ORDER BY is
            ' allowed there.
            sSQL = GetSQL_EmailTemplate(typConnection, sCondition)
            dtsEmailContentTemplate = typConnection.dbcConnector.GetDataSet(sSQL)
            emailTemplate = Populate_EmailTemplate(dtsEmailContentTemplate, typConnection)


            ' Stops before any rendering work when no matching active template exists.
            If emailTemplate.ID <= 0 Then
                Exit Function
            End If

            '#Fix Bug#00000520: Issue with email templates
            If clsEmailAndExportTypeVar.GetValue(EnumEmailAndExportType.Invoice, typConnection, ReturnTypes.Value).Trim = "" Then
                ' The template is rendered only when the Invoice entry of clsEmailAndExportTypeVar
                ' has a non-blank Value. Otherwise the user gets message
                ' clsEmailDocumentTemplate_1 naming Invoice, and the blank template is returned.
                typConnection.chlHandler.MLMsg_Handler("clsEmailDocumentTemplate_1", MsgBoxStyle.Critical, _
                                                        New String() {EnumEmailAndExportType.Invoice.ToString})
                Exit Function
            End If

            ' The RichEditControl is created in code and not placed on a form here, so it gets its
            ' own BindingContext for the mail-merge data source set below.
            riReportInterface.BindingContext = New BindingContext

            ' Merge fields with date values then format with the current culture's date pattern.
            riReportInterface.Options.Fields.UseCurrentCultureDateTimeFormat = True

            '#Fix Bug#00000520: Issue with email templates
            If sGLPeriodID = "" Then
                Dim typFMS_GLCalendarPeriod As New cls_FMS_GL_Calendar
                clsGL_CalendarFunction.GetGLPeriodID(Now, typFMS_GLCalendarPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
                sGLPeriodID = typFMS_GLCalendarPeriod.GLPeriod
            End If

            dtsEmailContentTemplate = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmailContentTemplate) = TrueFalseErrorType.False Then
                For dr = 0 To dtsEmailContentTemplate.Tables(0).Rows.Count - 1
                    With dtsEmailContentTemplate.Tables(0).Rows(dr)
                        hstExportFields.Item(.Item("Code").ToString.ToLower) = .Item("Description").ToString
                    End With
                Next
            End If

            dtsEmailContentTemplate = typConnection.prmParameters.GetParamDataset("DOCUMENT_COMPANY_INFO_FIELD_MATCH", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmailContentTemplate) = TrueFalseErrorType.False Then
                For dr = 0 To dtsEmailContentTemplate.Tables(0).Rows.Count - 1
                    With dtsEmailContentTemplate.Tables(0).Rows(dr)
                        hstInfoCompanyFields.Item(.Item("Code").ToString.ToLower) = .Item("Description").ToString
                    End With
                Next
            End If
            '--------------------------------------------------------
            ' Set paths.
            sTemplateContentRTFPath = sRTFFilePath
            sTemplateContentHTMLPath = sRTFFilePath

            If sTemplateContentRTFPath.Length = 0 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "RTF Path Is Not Correct !")
                Exit Function
            End If

            ' The file names follow the directory-plus-template-ID rule, for example template 12
            ' giving "12.rtf" and "12.html".
            sTemplateContentRTFPath = sTemplateContentRTFPath & emailTemplate.ID & ".rtf"
            sTemplateContentHTMLPath = sTemplateContentHTMLPath & emailTemplate.ID & ".html"

            ' The merge data for this path comes from clsMailMerge for the template type and
            ' reference ID. When it returns Nothing, the document is loaded without a data source.
            dvDebtor = clsMailMerge.GetMailMergeData(eTemplateType, lReferenceID, typConnection, 0)

            If Not dvDebtor Is Nothing Then
                riReportInterface.Options.MailMerge.DataSource = dvDebtor
            End If

            ' Without a server interface, the template file is read from the local file system. A
            ' missing file ends the method with the blank template, whereas the server branch goes
            ' on with an empty stream.
            If typConnection.chlHandler.ServerInterface Is Nothing Then

                If IO.File.Exists(sTemplateContentRTFPath) = False Then
                    Exit Function
                End If

                ' The whole file is read into memory, so no file handle stays open while the
                ' control loads it.
                msRTF = New MemoryStream(IO.File.ReadAllBytes(sTemplateContentRTFPath))
            Else
                'Get the actual file from the server
                fileStruc = typConnection.chlHandler.ServerInterface.GetFile(sTemplateContentRTFPath)

                ' Load the content if it was found
                If Not IsNothing(fileStruc.FileContent) Then
                    msRTF = New MemoryStream(fileStruc.FileContent)
                End If
            End If

            ' The document is loaded after the data source is assigned, so its merge fields can
            ' resolve against dvDebtor.
            riReportInterface.LoadDocument(msRTF, DevExpress.XtraRichEdit.DocumentFormat.Rtf)

            ' Turning ViewMergedData on makes the merge fields show values from the bound data
            ' rather than field codes; the three content strings are read after this switch.
            riReportInterface.Options.MailMerge.ViewMergedData = True

            ' RtfText, HtmlText and Text are copied from the same loaded document, so the three
            ' bodies stay in step with one another.
            If IsNothing(riReportInterface.Text) = False Then
                emailTemplate._TemplateContent_RTF.Insert(0, riReportInterface.RtfText)
                emailTemplate._TemplateContent_HTML.Insert(0, riReportInterface.HtmlText)
                emailTemplate._TemplateContent_TXT.Insert(0, riReportInterface.Text)
            End If

            ' Only this path returns the rendered template; every exit above returns the blank
            ' object created at the top.
            Return emailTemplate

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This method will be used to get template from email type
    ''' </summary>
    ''' <param name="lInvoiceID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmailTemplate_Debtor_CreditNotes(ByVal lInvoiceID As Long, _
                               ByVal typConnection As clsConnectionVars) As cls_EmailDocumentTemplate

        ' Blank default for every early exit and for the exception path, matching the other
        ' template loaders.
        GetEmailTemplate_Debtor_CreditNotes = New cls_EmailDocumentTemplate

        Try

            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim dtsEmailContentTemplate As DataSet

            Dim lExportMailTypeID As Long
            Dim fileStruc As SystemPublicInterface.cls_FileStructure

            Dim sTemplateContentRTFPath As String = ""

            Dim emailTemplate As New cls_EmailDocumentTemplate
            Dim dvDebtor As DataView = Nothing
            Dim hstExportFields As New Hashtable
            Dim hstInfoCompanyFields As New Hashtable

            Dim msRTF As New MemoryStream
            Dim sGLPeriodID As String = ""
            Dim riReportInterface As New DevExpress.XtraRichEdit.RichEditControl
            Dim sValue As String = ""
            Dim sRTFFilePath As String = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection)

            ' Get default template for letter.
            lExportMailTypeID = Val(clsEmailAndExportTypeVar.GetValue(EnumEmailAndExportType.CreditNotes, typConnection, ReturnTypes.ID))
            ' Val of a blank CreditNotes ID gives 0 and ends the method here.
            If lExportMailTypeID < 1 Then Exit Function

            sCondition = " where Active = " & 1 & " and TemplateForID = " & lExportMailTypeID
            sSQL = GetSQL_EmailTemplate(typConnection, sCondition)
            dtsEmailContentTemplate = typConnection.dbcConnector.GetDataSet(sSQL)
            emailTemplate = Populate_EmailTemplate(dtsEmailContentTemplate, typConnection)

            If emailTemplate.ID < 1 Then
                Exit Function
            End If

            ' The Value of the CreditNotes entry is the Name of the SQL_Statements row. GetDebtor
            ' looks the statement up by that name and uses the same name to fetch its field list.
            sValue = clsEmailAndExportTypeVar.GetValue(EnumEmailAndExportType.CreditNotes, typConnection, ReturnTypes.Value)

            ' The off-screen control needs its own BindingContext for the mail-merge binding, as
            ' in GetEmailTemplate_Debtor.
            riReportInterface.BindingContext = New BindingContext

            riReportInterface.Options.Fields.UseCurrentCultureDateTimeFormat = True

            '#Fix Bug#00000520: Issue with email templates
            If sGLPeriodID = "" Then
                ' The current GL period is taken from the calendar for the present date. GetDebtor
                ' uses it for %Current%, the ageing periods and %LastYear%.
                Dim typFMS_GLCalendarPeriod As New cls_FMS_GL_Calendar
                clsGL_CalendarFunction.GetGLPeriodID(Now, typFMS_GLCalendarPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
                sGLPeriodID = typFMS_GLCalendarPeriod.GLPeriod
            End If

            ' Builds a map from the parameter's Code, lower-cased, to its Description. For
            ' example, Code "DebtorName" with Description "Debtor Name" becomes key "debtorname".
            ' GetDebtor looks up these lower-cased keys when it replaces the field tokens. A later
            ' row with the same lowered code overwrites an earlier one.
            dtsEmailContentTemplate = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR_CREDITNOTES", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmailContentTemplate) = TrueFalseErrorType.False Then
                Dim dtTable As DataTable = dtsEmailContentTemplate.Tables(0)
                For dr = 0 To dtTable.Rows.Count - 1
                    hstExportFields(dtTable.Rows(dr).Item("Code").ToString.ToLower) = dtTable.Rows(dr).Item("Description").ToString
                Next
            End If

            ' Company tokens read this second map under fixed lower-case keys such as
            ' "companyname"; a key that is not configured is replaced with an empty string.
            dtsEmailContentTemplate = typConnection.prmParameters.GetParamDataset("DOCUMENT_COMPANY_INFO_FIELD_MATCH", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmailContentTemplate) = TrueFalseErrorType.False Then
                Dim dtTable As DataTable = dtsEmailContentTemplate.Tables(0)
                For dr = 0 To dtTable.Rows.Count - 1
                    hstInfoCompanyFields(dtTable.Rows(dr).Item("Code").ToString.ToLower) = dtTable.Rows(dr).Item("Description").ToString
                Next
            End If
            '--------------------------------------------------------
            ' Set path.
            sTemplateContentRTFPath = sRTFFilePath

            ' An empty directory setting is logged, and the blank template is returned before any
            ' file is requested.
            If sTemplateContentRTFPath.Length = 0 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "RTF Path Is Not Correct !")
                Exit Function
            End If

            sTemplateContentRTFPath = sTemplateContentRTFPath & emailTemplate.ID & ".rtf"

            ' The type passed in is CreditNotes, so GetDebtor treats lInvoiceID as an invoice. It
            ' finds the debtor through the invoice header and filters the statement on that
            ' invoice.
            dvDebtor = GetDebtor(lInvoiceID, sGLPeriodID, sValue, hstExportFields, hstInfoCompanyFields, EnumEmailAndExportType.CreditNotes, typConnection)

            If Not dvDebtor Is Nothing Then
                riReportInterface.Options.MailMerge.DataSource = dvDebtor
            End If

            'Get the actual file from the server
            fileStruc = typConnection.chlHandler.ServerInterface.GetFile(sTemplateContentRTFPath)

            ' Load the content if it was found
            If Not IsNothing(fileStruc.FileContent) Then
                ' A missing file leaves msRTF as the empty stream created at the top; this method
                ' has no local-disk branch.
                msRTF = New MemoryStream(fileStruc.FileContent)
            End If

            ' The load comes after the data source is set, so the merge fields can bind to
            ' dvDebtor.
            riReportInterface.LoadDocument(msRTF, DevExpress.XtraRichEdit.DocumentFormat.Rtf)

            riReportInterface.Options.MailMerge.ViewMergedData = True

            ' The three bodies are taken from one loaded document after merged data is switched
            ' on.
            If IsNothing(riReportInterface.Text) = False Then
                emailTemplate._TemplateContent_RTF.Insert(0, riReportInterface.RtfText)
                emailTemplate._TemplateContent_HTML.Insert(0, riReportInterface.HtmlText)
                emailTemplate._TemplateContent_TXT.Insert(0, riReportInterface.Text)
            End If

            Return emailTemplate

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This method will be used to get template from email type
    ''' </summary>
    ''' <param name="lDebtorID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmailTemplate_Debtor_Statement(ByVal lDebtorID As Long, _
                               ByVal typConnection As clsConnectionVars) As cls_EmailDocumentTemplate

        ' Blank default for early exits and exceptions; the loaded path returns emailTemplate
        ' instead.
        GetEmailTemplate_Debtor_Statement = New cls_EmailDocumentTemplate

        Try

            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim dtsEmailContentTemplate As DataSet

            Dim lExportMailTypeID As Long
            Dim fileStruc As SystemPublicInterface.cls_FileStructure

            Dim sTemplateContentRTFPath As String = ""

            Dim emailTemplate As New cls_EmailDocumentTemplate
            Dim dvDebtor As DataView = Nothing
            Dim hstExportFields As New Hashtable
            Dim hstInfoCompanyFields As New Hashtable

            Dim msRTF As New MemoryStream
            Dim sGLPeriodID As String = ""
            Dim riReportInterface As New DevExpress.XtraRichEdit.RichEditControl
            Dim sValue As String = ""
            Dim sRTFFilePath As String = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection)

            ' Get default template for letter.
            lExportMailTypeID = Val(clsEmailAndExportTypeVar.GetValue(EnumEmailAndExportType.DebtorStatement, typConnection, ReturnTypes.ID))
            ' A DebtorStatement type with no configured ID ends the method at this point.
            If lExportMailTypeID < 1 Then Exit Function

            sCondition = " where Active = " & 1 & " and TemplateForID = " & lExportMailTypeID
            sSQL = GetSQL_EmailTemplate(typConnection, sCondition)
            dtsEmailContentTemplate = (typConnection.dbcConnector.GetDataSet(sSQL))
            emailTemplate = Populate_EmailTemplate(dtsEmailContentTemplate, typConnection)

            If emailTemplate.ID < 1 Then
                Exit Function
            End If

            ' This Value is the SQL_Statements Name of the statement query that GetDebtor runs.
            sValue = clsEmailAndExportTypeVar.GetValue(EnumEmailAndExportType.DebtorStatement, typConnection, ReturnTypes.Value)

            riReportInterface.BindingContext = New BindingContext

            riReportInterface.Options.Fields.UseCurrentCultureDateTimeFormat = True

            '#Fix Bug#00000520: Issue with email templates
            If sGLPeriodID = "" Then
                Dim typFMS_GLCalendarPeriod As New cls_FMS_GL_Calendar
                clsGL_CalendarFunction.GetGLPeriodID(Now, typFMS_GLCalendarPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
                sGLPeriodID = typFMS_GLCalendarPeriod.GLPeriod
            End If

            ' Statements read their field descriptions from DOCUMENT_DEBTOR_FIELD_MATCH, keyed by
            ' lower-cased Code, while credit notes use their own parameter list.
            dtsEmailContentTemplate = typConnection.prmParameters.GetParamDataset("DOCUMENT_DEBTOR_FIELD_MATCH", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmailContentTemplate) = TrueFalseErrorType.False Then
                Dim dtTable As DataTable = dtsEmailContentTemplate.Tables(0)
                For dr = 0 To dtTable.Rows.Count - 1
                    hstExportFields(dtTable.Rows(dr).Item("Code").ToString.ToLower) = dtTable.Rows(dr).Item("Description").ToString
                Next
            End If

            dtsEmailContentTemplate = typConnection.prmParameters.GetParamDataset("DOCUMENT_COMPANY_INFO_FIELD_MATCH", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmailContentTemplate) = TrueFalseErrorType.False Then
                Dim dtTable As DataTable = dtsEmailContentTemplate.Tables(0)
                For dr = 0 To dtTable.Rows.Count - 1
                    hstInfoCompanyFields(dtTable.Rows(dr).Item("Code").ToString.ToLower) = dtTable.Rows(dr).Item("Description").ToString
                Next
            End If
            '--------------------------------------------------------
            ' Set path.
            sTemplateContentRTFPath = sRTFFilePath

            If sTemplateContentRTFPath.Length = 0 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "RTF Path Is Not Correct !")
                Exit Function
            End If

            sTemplateContentRTFPath = sTemplateContentRTFPath & emailTemplate.ID & ".rtf"

            ' With DebtorStatement as the type, GetDebtor uses lDebtorID directly as the debtor
            ' and filters on [Debtor].[ID] rather than on an invoice.
            dvDebtor = GetDebtor(lDebtorID, sGLPeriodID, sValue, hstExportFields, hstInfoCompanyFields, EnumEmailAndExportType.DebtorStatement, typConnection)

            If Not dvDebtor Is Nothing Then
                riReportInterface.Options.MailMerge.DataSource = dvDebtor
            End If
            'Get the actual file from the server
            fileStruc = typConnection.chlHandler.ServerInterface.GetFile(sTemplateContentRTFPath)

            ' Load the content if it was found
            If Not IsNothing(fileStruc.FileContent) Then
                ' Without server content, the empty stream created at the top is what gets loaded.
                msRTF = New MemoryStream(fileStruc.FileContent)
            End If

            riReportInterface.LoadDocument(msRTF, DevExpress.XtraRichEdit.DocumentFormat.Rtf)

            riReportInterface.Options.MailMerge.ViewMergedData = True

            If IsNothing(riReportInterface.Text) = False Then
                emailTemplate._TemplateContent_RTF.Insert(0, riReportInterface.RtfText)
                emailTemplate._TemplateContent_HTML.Insert(0, riReportInterface.HtmlText)
                emailTemplate._TemplateContent_TXT.Insert(0, riReportInterface.Text)
            End If

            Return emailTemplate

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This method will be used to get template from email table
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_EmailTemplate(ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal sCondition As String = "") As String

        ' Returns the SELECT for templates joined to their type parameters. sCondition is appended
        ' unchanged after the derived table, so it must begin with WHERE and may end with ORDER
        ' BY.
        GetSQL_EmailTemplate = ""
        Dim sReturn As String = ""

        Try

            ' The inner SELECT is wrapped as a derived table aliased EmailTemplate. A caller's
            ' condition can then use EmailTemplate.ID or EmailTemplate.TemplateName, and also any
            ' computed column, without knowing the joins.
            sReturn = " SELECT * FROM("
            sReturn &= " SELECT "
            sReturn &= "  EmailTemplate.[ID] "
            sReturn &= ", [TemplateName] "
            sReturn &= ", [TemplateForID] "
            sReturn &= ", [Sender] "
            sReturn &= ", [ReceiverEmailTypeID] "
            sReturn &= ", [SenderEmailTypeID] "
            sReturn &= ", [CCEmail] "
            sReturn &= ", [BCCEmail] "
            sReturn &= ", [ReplyTo]  "
            sReturn &= ", [Subject] "
            sReturn &= ", EmailTemplate.[LastUpdated] "
            sReturn &= ", EmailTemplate.[LastUserID] "
            sReturn &= ", [Note] "
            sReturn &= ", [CreateByID] "
            sReturn &= ", [CreateDate] "
            sReturn &= ", [Filename] "
            sReturn &= ", [ShowSaveAsFlag] "
            sReturn &= ", [DefaultPath] "
            sReturn &= ", EmailTemplate.[Active] "
            sReturn &= ", [TemplateUserID] "
            sReturn &= ", UseSender"
            sReturn &= ", UseSenderCC"
            sReturn &= ", UseSenderBCC"
            sReturn &= ", SendAsOneEmail"
            ' isNull defaults keep every joined column non-null, because Populate_EmailTemplate
            ' converts these columns without checking for DBNull.
            sReturn &= ", isnull(pFor.code, '') as ExportMailingTypeCode"
            sReturn &= ", isNull(pSender.ID, 0) as SenderReferenceTypeID"
            sReturn &= ", isNull(pSender.Code, '') as SenderReferenceTypeCode"
            sReturn &= ", isNull(pSender.Description, '') as SenderReferenceTypeDescription"
            ' NumField1 falls back to the text '0', which converts to 0 when
            ' Populate_EmailTemplate assigns the eNum fields.
            sReturn &= ", isNull(pSender.NumField1, '0') as SenderReferenceTypeeNum"
            sReturn &= ", isNull(pReceiver.ID, 0) as ReceiverReferenceTypeID"
            sReturn &= ", isNull(pReceiver.Code, '') as ReceiverReferenceTypeCode"
            sReturn &= ", isNull(pReceiver.Description, '') as ReceiverReferenceTypeDescription"
            sReturn &= ", isNull(pReceiver.NumField1, '0') as ReceiverReferenceTypeeNum"
            sReturn &= ", isnull(sqlst.SQL_Statement, '') as SQLGetDocumentSenderID "
            sReturn &= " FROM [EmailTemplate] "
            ' Exm. Template For, Email Type
            sReturn &= " left join Param pFor on pFor.ID =  EmailTemplate.TemplateForID "
            ' pFor is the Param row named by the template's TemplateForID. Its numfield2 and
            ' numfield3 point to the sender and receiver reference-type Param rows, and its
            ' numfield4 points to the SQL_Statements row used to find a document's sender.
            sReturn &= " left join Param pSender on pSender.ID =  pfor.numfield2 "
            sReturn &= " left join Param pReceiver on pReceiver.ID =  pfor.numfield3"
            sReturn &= " left join SQL_Statements as SQLst on SQLst.ID = pfor.numfield4  "
            sReturn &= " ) AS EmailTemplate "
            ' The condition is inserted as raw SQL text; any value inside it must already be
            ' escaped, as the callers here do with Str2SQL.
            sReturn &= sCondition

        Catch Ex As Exception
            ' When building fails, the LogCriticalError call replaces the query, so running it
            ' logs the failure rather than returning template rows.
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_EmailTemplate = sReturn

    End Function

    ''' <summary>
    ''' This method will be used to get email template based on email template table
    ''' </summary>
    ''' <param name="lEmailTemplateID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmailTemplate(ByVal lEmailTemplateID As Long, ByVal typConnection As clsConnectionVars) As cls_EmailDocumentTemplate

        ' Blank default in case the lookup below throws.
        GetEmailTemplate = New cls_EmailDocumentTemplate

        Try
            ' Delegates to the string overload with a WHERE on the derived table's ID column; a
            ' missing ID comes back as a blank template.
            GetEmailTemplate = GetEmailTemplate(" WHERE EmailTemplate.ID = " & lEmailTemplateID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Runs GetSQL_EmailTemplate with a raw WHERE clause and maps the first returned row. More rows
    ''' than one are ignored, and no rows give a blank object.
    ''' </summary>
    Public Shared Function GetEmailTemplate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_EmailDocumentTemplate

        GetEmailTemplate = New cls_EmailDocumentTemplate

        Try

            ' SQL
            Dim sSQL As String = ""

            ' Get sql.
            sSQL = GetSQL_EmailTemplate(typConnection, sSearchClause)

            ' Populate object.
            GetEmailTemplate = Populate_EmailTemplate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetTemplateEmailTypeID(ByVal eType As EnumEmailAndExportType, _
                                                 ByVal typConnection As clsConnectionVars) As Long
        ' Nothing for a Long is 0, so 0 is returned when no active template exists or when the
        ' query fails.
        GetTemplateEmailTypeID = Nothing

        Try
            Dim lExportMailTypeID As Long
            Dim dtsEmailTemplate As DataSet
            Dim sSQL As String = ""

            ' No guard is applied to the ID here; a type without an ID makes the query look for
            ' TemplateForID 0.
            lExportMailTypeID = Val(clsEmailAndExportTypeVar.GetValue(eType, typConnection, ReturnTypes.ID))
            ' TOP 1 with no ORDER BY returns just one active template's receiver email type for
            ' the type.
            sSQL = "SELECT TOP 1 ReceiverEmailTypeID FROM EmailTemplate WHERE Active = 1 AND TemplateForID = " & lExportMailTypeID

            dtsEmailTemplate = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A failed query is reported and gives 0; an empty result also gives 0, but silently.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsEmailTemplate)
                Case DBConnector.TrueFalseErrorType.Error
                    ' Error getting dataset.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)
                    Exit Function

                Case DBConnector.TrueFalseErrorType.True
                    ' No template found.

                Case DBConnector.TrueFalseErrorType.False
                    With dtsEmailTemplate.Tables(0).Rows(0)
                        GetTemplateEmailTypeID = .Item("ReceiverEmailTypeID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This method will be used to check existing email template
    ''' </summary>
    ''' <param name="sCode"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lExceptID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsExist_EmailTemplate(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        ' Returns False unless another template already uses the name. lExceptID removes the
        ' template being edited from the search, so renaming template 5 to its own name does not
        ' count as a clash.
        IsExist_EmailTemplate = False

        Try
            ' The name is escaped with Str2SQL. The lookup goes through GetEmailTemplate, so
            ' inactive templates also count as existing.
            If GetEmailTemplate(" WHERE EmailTemplate.TemplateName = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND EmailTemplate.ID <> " & lExceptID, typConnection).ID > 0 Then
                Return True
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This method will be used to check if email template exist
    ''' </summary>
    ''' <param name="eTemplateForType"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsExist_EmailTemplate(ByVal eTemplateForType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As Boolean
        ' False is the answer for a type without a parameter and for any failure.
        IsExist_EmailTemplate = False

        Try
            Dim lExportMailTypeID As Long

            ' Finds the EXPORT_MAILING_TYPE parameter whose NumField1 matches the enum. No Active
            ' filter is applied below, so inactive templates count as existing.
            lExportMailTypeID = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", eTemplateForType, ManageParameters.ReturnTypes.NumField1, False)
            If lExportMailTypeID < 1 Then Exit Function

            ' Any template row for the type, active or not, makes this True.
            If GetEmailTemplate(" WHERE EmailTemplate.TemplateForID = " & lExportMailTypeID.ToString, typConnection).ID > 0 Then
                Return True
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This method will be used to check existing email template for Specific Template type
    ''' </summary>
    ''' <param name="iID"></param>
    ''' <param name="lTemplateID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsExist_TemplateFor(ByVal iID As Integer, ByVal lTemplateID As Long, ByVal lUserID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        ' False is the default only for the exception path; each database outcome returns
        ' explicitly below.
        IsExist_TemplateFor = False

        Try

            Dim sSQL As String = ""
            Dim dsTemp As DataSet

            ' Looks for another active template with the same TemplateForID and exactly the same
            ' TemplateUserID, leaving out lTemplateID itself. A shared template (user 0) and a
            ' user-specific one are therefore checked separately.
            sSQL = " SELECT top 1 "
            sSQL &= "  [ID] "
            sSQL &= " FROM [EmailTemplate] "
            sSQL &= " WHERE [TemplateForID] = " & iID
            sSQL &= " AND [Active] = 1"
            sSQL &= " AND [TemplateUserID] = " & lUserID
            sSQL &= " AND [ID] <> " & lTemplateID

            dsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case TrueFalseErrorType.Error
                    ' Error getting dataset.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)
                    ' A failed query answers True, so a caller that blocks saving when a template
                    ' exists also blocks it when the check cannot run.
                    Return True

                Case TrueFalseErrorType.False
                    ' Return True because there is already an active template for this type
                    Return True

                Case TrueFalseErrorType.True
                    ' Return false because there is no active template for this type
                    Return False

            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This method will be used in invoicing, get debtor fields for email templates for specific period
    ''' </summary>
    ''' <param name="lID"></param>
    ''' <param name="sPeriod"></param>
    ''' <param name="sFieldsGetFrom"></param>
    ''' <param name="hstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDebtor(ByVal lID As Long, ByVal sPeriod As String, ByVal sFieldsGetFrom As String, _
                                        ByVal hstData As Hashtable, ByVal hstCompanyInfoData As Hashtable, _
                                        ByVal EnumEmailType As EnumEmailAndExportType, _
                                        ByVal typConnection As clsConnectionVars) As DataView

        ' Builds the merge DataView for a debtor or invoice document by filling the placeholders
        ' in a stored SQL_Statements query. It returns Nothing when the inputs are missing or the
        ' statement cannot be found.
        GetDebtor = Nothing

        Try

            ' Both an ID and a period are required, because the ageing placeholders and %LastYear%
            ' are all derived from sPeriod.
            If lID = 0 Or sPeriod.Trim = "" Then
                Return Nothing
            End If

            Dim sSQL As String = ""
            Dim dvSQL As DataView
            Dim sbSQL As StringBuilder
            Dim iLastYear As Integer = 0
            Dim sFaxNo As String = ""
            Dim sTelephoneNo As String = ""
            Dim faxType As New cls_FMS_InvoiceHeader
            Dim iDebtorID As Long
            Dim iInvoiceID As Long

            Dim sDBName As String = ""

            ' Only DebtorStatement treats lID as a debtor ID. Every other type treats it as an
            ' invoice ID and reads the debtor from that invoice's CustID.
            If EnumEmailType = EnumEmailAndExportType.DebtorStatement Then
                iDebtorID = lID
            Else
                iInvoiceID = lID
                iDebtorID = clsInvoiceHeader.GetFMS_InvoiceHeader(iInvoiceID, typConnection).CustID
            End If


            ' An empty statement name gives message clsEmailDocumentTemplate_1 naming the type,
            ' and the method returns Nothing.
            If sFieldsGetFrom.Trim = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsEmailDocumentTemplate_1", MsgBoxStyle.Critical, _
                                                      New String() {EnumEmailType.ToString})
                Exit Function
            Else
                sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)
            End If

            dvSQL = typConnection.dbcConnector.GetDataView(sSQL)

            ' A view without a Table means the statement lookup itself failed, as opposed to
            ' finding no row.
            If dvSQL.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
                Exit Function

            End If

            ' No SQL_Statements row with that Name gives message clsEmailDocumentTemplate_2 and
            ' Nothing.
            If dvSQL.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsEmailDocumentTemplate_2", MsgBoxStyle.Critical)
                Exit Function
            End If

            ' If several rows share the name, the first one returned is used.
            sSQL = dvSQL.Item(0)("SQL_Statement").ToString


            sbSQL = New StringBuilder(sSQL)
            ' StringBuilder.Replace is ordinal and replaces every occurrence, so tokens in the
            ' stored query must match this casing exactly, for example %Current% and not
            ' %current%.
            sbSQL.Replace("%Current%", sPeriod)
            ' Each ageing token becomes the period returned by
            ' clsDebtorTransaction.GetAdjustedPeriod for the current period and that ageing
            ' bucket.
            sbSQL.Replace("%30Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            sbSQL.Replace("%60Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            sbSQL.Replace("%90Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            sbSQL.Replace("%120Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))
            sbSQL.Replace("%DebtorID%", iDebtorID)
            ' The fax telephone type is looked up on every call here instead of through the
            ' _lFaxTypeID cache.
            sbSQL.Replace("%FaxTypeID%", Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID)))
            ' The numbers are escaped with SQLTextValue, which doubles single quotes. The stored
            ' query is expected to place these tokens inside quoted text.
            sFaxNo = GetDefaultFaxNo(iDebtorID, typConnection)
            sbSQL.Replace("%Get_Default_Fax_Nbr%", SQLTextValue(sFaxNo))
            sTelephoneNo = GetDefaultTelephoneNo(iDebtorID, typConnection)
            sbSQL.Replace("%Get_Default_Telephone_Nbr%", SQLTextValue(sTelephoneNo))

            ' The first four characters of the period are its year. For example, period "202405"
            ' gives 2024, and replacing "2024" with "2023" yields "202305" for %LastYear%.
            iLastYear = Val(sPeriod.Substring(0, 4))
            sbSQL.Replace("%LastYear%", sPeriod.Replace(iLastYear, iLastYear - 1))
            sbSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            ' The current user's name is looked up by UserID and inserted as escaped quoted text.
            sbSQL.Replace("%SystemAuthorName%", SQLTextValue(GetUserFullName(typConnection.chlHandler.UserID, typConnection)))

            Dim sFields As String

            ' The grid info lines for the same statement name list the DBFieldName tokens to
            ' replace. A failed read is reported, and processing continues without those
            ' replacements.
            Dim dtsFields As DataSet = clsGridInfo.GetGridInfoLines(sFieldsGetFrom, typConnection)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    For dr = 0 To dtsFields.Tables(0).Rows.Count - 1

                        With dtsFields.Tables(0).Rows(dr)
                            sFields = "%" & .Item("DBFieldName") & "%"
                            sDBName = LCase(.Item("DBFieldName"))
                            ' For each line, the %DBFieldName% token is replaced with the
                            ' description stored under the lower-cased name in hstData, escaped
                            ' for use inside square brackets. When the key is missing,
                            ' Convert.ToString turns Nothing into an empty string.
                            sbSQL.Replace(sFields, SQLBracketedName(hstData.Item(sDBName)))

                        End With
                    Next
            End Select

            'get company info
            sbSQL.Replace("%CompanyName%", SQLBracketedName(hstCompanyInfoData.Item("companyname")))
            ' The company tokens read fixed keys from hstCompanyInfoData, and the key does not
            ' always match the token: %CompanyOperationalAddress% reads "companyoperationaddress".
            sbSQL.Replace("%CompanyPostalAddress%", SQLBracketedName(hstCompanyInfoData.Item("companypostaladdress")))
            sbSQL.Replace("%CompanyOperationalAddress%", SQLBracketedName(hstCompanyInfoData.Item("companyoperationaddress")))
            sbSQL.Replace("%CompanyPostalContact%", SQLBracketedName(hstCompanyInfoData.Item("companypostalcontact")))
            sbSQL.Replace("%CompanyOperationContact%", SQLBracketedName(hstCompanyInfoData.Item("companyoperationcontact")))
            sbSQL.Replace("%CompanyTradingName%", SQLBracketedName(hstCompanyInfoData.Item("companytradingname")))
            sbSQL.Replace("%CompanyTelephoneNo%", SQLBracketedName(hstCompanyInfoData.Item("companytelephoneno")))
            sbSQL.Replace("%CompanyFaxNo%", SQLBracketedName(hstCompanyInfoData.Item("companyfaxno")))
            sbSQL.Replace("%CompanyEmailAddress%", SQLBracketedName(hstCompanyInfoData.Item("companyemailaddress")))
            sbSQL.Replace("%CompanyABN%", SQLBracketedName(hstCompanyInfoData.Item("companyabn")))
            sbSQL.Replace("%CompanyWebAddress%", SQLBracketedName(hstCompanyInfoData.Item("companywebaddress")))

            ' Starting the appended filter on a new line keeps it out of any -- comment that ends
            ' the stored statement's last line.
            sbSQL.Append(vbCrLf)
            ' The filter matches the ID choice above: the debtor table for statements, and the
            ' invoice header for every other type.
            If EnumEmailType = EnumEmailAndExportType.DebtorStatement Then
                sbSQL.Append(" WHERE [Debtor].[ID] = ")
                sbSQL.Append(iDebtorID)

            Else
                sbSQL.Append(" WHERE [fms_invoiceheader].[ID] = ")
                sbSQL.Append(iInvoiceID)

            End If

            sSQL = sbSQL.ToString

            ' The completed statement runs once; a view without a Table signals failure and is
            ' reported.
            GetDebtor = typConnection.dbcConnector.GetDataView(sSQL)

            If GetDebtor.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)

            Else
                ' Only the first row's numeric columns are adjusted. A DBNull Double, Single or
                ' Decimal becomes 0, and any other value is rewritten with the "DecimalTwo" number
                ' format, so the merged document shows formatted amounts.
                If GetDebtor.Count > 0 Then

                    For dc As Integer = 0 To GetDebtor.Table.Columns.Count - 1

                        Select Case GetDebtor.Table.Columns(dc).DataType.Name
                            Case "Double", "Single", "Decimal"

                                If IsDBNull(GetDebtor.Item(0).Item(dc)) Then
                                    GetDebtor.Item(0).Item(dc) = 0
                                Else
                                    GetDebtor.Item(0).Item(dc) = typConnection.mlpProcessor.FormatNumber(GetDebtor.Item(0).Item(dc), "DecimalTwo")
                                End If

                        End Select

                    Next

                End If
            End If


        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetConsignment(ByVal lConsignmentID As Long, ByVal sFieldsGetFrom As String, _
                                       ByVal hstData As Hashtable, ByVal hstCompanyInfoData As Hashtable, _
                                       ByVal typConnection As clsConnectionVars) As DataView

        ' Fills a consignment merge query in the same way as GetDebtor. There are no period or
        ' telephone tokens; %FaxTypeID% takes the shared cached value.
        GetConsignment = Nothing

        Try

            ' A zero consignment ID returns Nothing before any statement is fetched.
            If lConsignmentID = 0 Then
                Return Nothing
            End If

            Dim sSQL As String = ""
            Dim dvSQL As DataView
            Dim sbSQL As StringBuilder

            Dim sDBName As String = ""

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)
            dvSQL = typConnection.dbcConnector.GetDataView(sSQL)

            ' Emptiness is tested on the DataSet behind the view. A missing statement gives a
            ' specific error naming sFieldsGetFrom rather than a user message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dvSQL.Table.DataSet)
                Case TrueFalseErrorType.Error
                    ' Error getting dataset.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)
                    Exit Function

                Case TrueFalseErrorType.True
                    ' SQL statement not found.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "SQL Statement for Document Template " & sFieldsGetFrom & " not found.", MsgBoxStyle.Critical)
                    Exit Function

                Case TrueFalseErrorType.False
                    ' The first matching statement row is used.
                    sSQL = dvSQL.Item(0)("SQL_Statement").ToString
            End Select

            sbSQL = New StringBuilder(sSQL)

            Dim sFields As String

            Dim dtsFields As DataSet = clsGridInfo.GetGridInfoLines(sFieldsGetFrom, typConnection)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    For dr = 0 To dtsFields.Tables(0).Rows.Count - 1

                        With dtsFields.Tables(0).Rows(dr)
                            sFields = "%" & .Item("DBFieldName") & "%"
                            sDBName = LCase(.Item("DBFieldName"))
                            ' The same field-token rule as GetDebtor: lower-cased lookup in
                            ' hstData, bracket-escaped, and empty when the key is missing.
                            sbSQL.Replace(sFields, SQLBracketedName(hstData.Item(sDBName)))

                        End With
                    Next
            End Select
            ' _lFaxTypeID is read as it stands; it holds 0 until one of the field methods that
            ' fill it has run in this process.
            sbSQL.Replace("%FaxTypeID%", _lFaxTypeID)
            ' The consignment ID is inserted as a number wherever the stored query uses
            ' %ConsignmentID%, in addition to the filter appended below.
            sbSQL.Replace("%ConsignmentID%", lConsignmentID)
            ' The author name goes in as escaped quoted text.
            sbSQL.Replace("%SystemAuthorName%", SQLTextValue(GetUserFullName(typConnection.chlHandler.UserID, typConnection)))


            'get company info
            sbSQL.Replace("%CompanyName%", SQLBracketedName(hstCompanyInfoData.Item("companyname")))
            ' The company keys match the ones GetDebtor reads, including "companyoperationaddress"
            ' for %CompanyOperationalAddress%.
            sbSQL.Replace("%CompanyPostalAddress%", SQLBracketedName(hstCompanyInfoData.Item("companypostaladdress")))
            sbSQL.Replace("%CompanyOperationalAddress%", SQLBracketedName(hstCompanyInfoData.Item("companyoperationaddress")))
            sbSQL.Replace("%CompanyPostalContact%", SQLBracketedName(hstCompanyInfoData.Item("companypostalcontact")))
            sbSQL.Replace("%CompanyOperationContact%", SQLBracketedName(hstCompanyInfoData.Item("companyoperationcontact")))
            sbSQL.Replace("%CompanyTradingName%", SQLBracketedName(hstCompanyInfoData.Item("companytradingname")))
            sbSQL.Replace("%CompanyTelephoneNo%", SQLBracketedName(hstCompanyInfoData.Item("companytelephoneno")))
            sbSQL.Replace("%CompanyFaxNo%", SQLBracketedName(hstCompanyInfoData.Item("companyfaxno")))
            sbSQL.Replace("%CompanyEmailAddress%", SQLBracketedName(hstCompanyInfoData.Item("companyemailaddress")))
            sbSQL.Replace("%CompanyABN%", SQLBracketedName(hstCompanyInfoData.Item("companyabn")))
            sbSQL.Replace("%CompanyWebAddress%", SQLBracketedName(hstCompanyInfoData.Item("companywebaddress")))

            ' The new line keeps the appended WHERE clear of a trailing -- comment in the stored
            ' query.
            sbSQL.Append(vbCrLf)
            sbSQL.Append(" WHERE [TMS_Consignment].[ID] = ")
            sbSQL.Append(lConsignmentID)

            sSQL = sbSQL.ToString

            GetConsignment = typConnection.dbcConnector.GetDataView(sSQL)

            If GetConsignment.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)

            Else
                ' As in GetDebtor, only the first row's floating and decimal columns are
                ' zero-filled or formatted with "DecimalTwo".
                If GetConsignment.Count > 0 Then

                    For dc As Integer = 0 To GetConsignment.Table.Columns.Count - 1

                        Select Case GetConsignment.Table.Columns(dc).DataType.Name
                            Case "Double", "Single", "Decimal"

                                If IsDBNull(GetConsignment.Item(0).Item(dc)) Then
                                    GetConsignment.Item(0).Item(dc) = 0
                                Else
                                    GetConsignment.Item(0).Item(dc) = typConnection.mlpProcessor.FormatNumber(GetConsignment.Item(0).Item(dc), "DecimalTwo")
                                End If

                        End Select

                    Next

                End If
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This method will be used in email template for debtor fields
    ''' </summary>
    ''' <param name="sFieldsGetFrom"></param>
    ''' <param name="hstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDebtorFields(ByVal sFieldsGetFrom As String, ByVal hstData As Hashtable, _
                                           ByVal typConnection As clsConnectionVars) As DataView

        ' Returns a DataView from a debtor-field statement after token substitution; Nothing is
        ' returned for an empty name and on failure.
        GetDebtorFields = Nothing

        Try

            ' Len of Nothing is 0, so a missing name and an empty name both return Nothing.
            If Len(sFieldsGetFrom) = 0 Then Return Nothing

            Dim sSQL As String = ""
            Dim dvSQL As DataView
            Dim sbSQL As StringBuilder
            Dim iLastYear As Integer = 0
            Dim iDebtorID As Long = 0
            Dim iInvoiceID As Long = 0
            Dim typFMS_GLCalendarPeriod As New cls_FMS_GL_Calendar
            Dim sGLPeriod As String = ""
            Dim bReturnValue As Boolean

            Dim sDBName As String = ""

            ' Fills the shared fax type cache the first time; later calls, including
            ' GetConsignment, reuse the value.
            If _lFaxTypeID = 0 Then
                _lFaxTypeID = Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID))
            End If

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)
            dvSQL = typConnection.dbcConnector.GetDataView(sSQL)
            ' Nothing or a view without a Table both mean the lookup failed and are reported
            ' through Err_Handler.
            If dvSQL Is Nothing OrElse dvSQL.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
                Exit Function
            End If

            ' No statement with the name gives message frmEmailTemplate_02 as an exclamation, and
            ' the method returns Nothing.
            If dvSQL.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmEmailTemplate_02", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            sSQL = dvSQL.Item(0)("SQL_Statement").ToString

            'get period for debtor overdue, current
            bReturnValue = clsGL_CalendarFunction.GetGLPeriodID(Now, typFMS_GLCalendarPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
            ' When the calendar has no period for today, one is built from the date. For example,
            ' 3 March 2024 gives "2024" & Right("0003", 2) = "202403".
            If bReturnValue = False Then
                sGLPeriod = Format(Now(), "yyyy") & Right("00" & Format(Now(), "MM"), 2)
            Else
                sGLPeriod = typFMS_GLCalendarPeriod.GLPeriod
            End If

            sbSQL = New StringBuilder(sSQL)
            ' The same period tokens as GetDebtor, with the ageing periods taken from
            ' GetAdjustedPeriod applied to sGLPeriod.
            sbSQL.Replace("%Current%", sGLPeriod)
            sbSQL.Replace("%30Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            sbSQL.Replace("%60Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            sbSQL.Replace("%90Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            sbSQL.Replace("%120Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))
            sbSQL.Replace("%DebtorID%", iInvoiceID)
            sbSQL.Replace("%FaxTypeID%", _lFaxTypeID)

            Dim sFields As String

            Dim dtsFields As DataSet = clsGridInfo.GetGridInfoLines(sFieldsGetFrom, typConnection)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    For dr = 0 To dtsFields.Tables(0).Rows.Count - 1

                        With dtsFields.Tables(0).Rows(dr)
                            sFields = "%" & .Item("DBFieldName") & "%"
                            sDBName = LCase(.Item("DBFieldName"))
                            ' Field tokens come from the grid info lines and are replaced by the
                            ' lower-cased hstData descriptions, bracket-escaped.
                            sbSQL.Replace(sFields, SQLBracketedName(hstData.Item(sDBName)))

                        End With
                    Next
            End Select

            ' Stripped these mandatory fields as a customer request.
            sbSQL.Replace(", Email.EmailAddress AS [%Email%]", "--, Email.EmailAddress AS [%Email%]")
            ' Each replacement prefixes a column expression with "--", which turns the rest of
            ' that statement line into a SQL comment and drops the column. This works only when
            ' the expression starts its own line in the stored query, and the match is exact and
            ' case-sensitive. The %Email% pattern matches only if no grid line named Email already
            ' replaced that token above.
            sbSQL.Replace(", [Companyinfo].name", "--, [Companyinfo].name")
            sbSQL.Replace(", CAST(CompanyinfoPostalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoPostalAddress.Address as varchar(2000))")
            sbSQL.Replace(", CAST(CompanyinfoOperationalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoOperationalAddress.Address as varchar(2000))")
            sbSQL.Replace(", [Companyinfo].PostalContact", "--, [Companyinfo].PostalContact")
            sbSQL.Replace(", [Companyinfo].OperationContact", "--, [Companyinfo].OperationContact")
            sbSQL.Replace(", [Companyinfo].TradingName", "--, [Companyinfo].TradingName")
            sbSQL.Replace(", [Companyinfo].TelephoneNo", "--, [Companyinfo].TelephoneNo")
            sbSQL.Replace(", [Companyinfo].FaxNo", "--, [Companyinfo].FaxNo")
            sbSQL.Replace(", [Companyinfo].EmailAddress", "--, [Companyinfo].EmailAddress")
            sbSQL.Replace(", [Companyinfo].ABN", "--, [Companyinfo].ABN")
            sbSQL.Replace(", [Companyinfo].WebAddress", "--, [Companyinfo].WebAddress")
            sbSQL.Replace(", '%SystemAuthorName%' as [SystemAuthorName]", "--, '%SystemAuthorName%' as [SystemAuthorName]")

            ' Last Year.
            If bReturnValue = False Then
                ' Both branches take the year as the first four characters of sGLPeriod, because
                ' the fallback period above also starts with the four-digit year.
                iLastYear = Format(Now(), "yyyy")
            Else
                iLastYear = Val(sGLPeriod.Substring(0, 4))
            End If
            ' The year text inside the period is swapped for the previous year, for example
            ' "202403" becoming "202303".
            sbSQL.Replace("%LastYear%", sGLPeriod.Replace(iLastYear, iLastYear - 1))

            sbSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)


            sbSQL.Append(vbCrLf)
            sbSQL.Append(" WHERE [FMS_Invoiceheader].[ID] = ")
            sbSQL.Append(iDebtorID)

            sSQL = sbSQL.ToString

            GetDebtorFields = typConnection.dbcConnector.GetDataView(sSQL)

            ' A view without a Table means the final query failed; the view is still returned to
            ' the caller.
            If GetDebtorFields.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetDebtorFields_CreditNotes(ByVal sFieldsGetFrom As String, ByVal hstData As Hashtable, _
                                           ByVal typConnection As clsConnectionVars) As DataView

        ' Follows GetDebtorFields step for step. The only difference is that the appended filter
        ' uses iInvoiceID instead of iDebtorID.
        GetDebtorFields_CreditNotes = Nothing

        Try

            If Len(sFieldsGetFrom) = 0 Then Return Nothing

            Dim sSQL As String = ""
            Dim dvSQL As DataView
            Dim sbSQL As StringBuilder
            Dim iLastYear As Integer = 0
            Dim iDebtorID As Long = 0
            Dim iInvoiceID As Long = 0
            Dim typFMS_GLCalendarPeriod As New cls_FMS_GL_Calendar
            Dim sGLPeriod As String = ""
            Dim bReturnValue As Boolean

            Dim sDBName As String = ""

            ' Fills the shared fax type cache on first use, as the other field methods do.
            If _lFaxTypeID = 0 Then
                _lFaxTypeID = Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID))
            End If

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)
            dvSQL = typConnection.dbcConnector.GetDataView(sSQL)
            If dvSQL Is Nothing OrElse dvSQL.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
                Exit Function
            End If

            ' A missing statement gives message frmEmailTemplate_02, the same as the invoice
            ' variant.
            If dvSQL.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmEmailTemplate_02", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            sSQL = dvSQL.Item(0)("SQL_Statement").ToString

            'get period for debtor overdue, current
            bReturnValue = clsGL_CalendarFunction.GetGLPeriodID(Now, typFMS_GLCalendarPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
            ' Falls back to a yyyyMM period built from today when the calendar has none.
            If bReturnValue = False Then
                sGLPeriod = Format(Now(), "yyyy") & Right("00" & Format(Now(), "MM"), 2)
            Else
                sGLPeriod = typFMS_GLCalendarPeriod.GLPeriod
            End If

            sbSQL = New StringBuilder(sSQL)
            sbSQL.Replace("%Current%", sGLPeriod)
            sbSQL.Replace("%30Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            sbSQL.Replace("%60Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            sbSQL.Replace("%90Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            sbSQL.Replace("%120Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))
            sbSQL.Replace("%DebtorID%", iDebtorID)
            sbSQL.Replace("%FaxTypeID%", _lFaxTypeID)

            Dim sFields As String

            Dim dtsFields As DataSet = clsGridInfo.GetGridInfoLines(sFieldsGetFrom, typConnection)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    For dr = 0 To dtsFields.Tables(0).Rows.Count - 1

                        With dtsFields.Tables(0).Rows(dr)
                            sFields = "%" & .Item("DBFieldName") & "%"
                            sDBName = LCase(.Item("DBFieldName"))
                            sbSQL.Replace(sFields, SQLBracketedName(hstData.Item(sDBName)))

                        End With
                    Next
            End Select

            ' Stripped these mandatory fields as a customer request.
            sbSQL.Replace(", Email.EmailAddress AS [%Email%]", "--, Email.EmailAddress AS [%Email%]")
            ' Comments out the listed columns with "--", under the same own-line, case-sensitive
            ' matching rule as GetDebtorFields.
            sbSQL.Replace(", [Companyinfo].name", "--, [Companyinfo].name")
            sbSQL.Replace(", CAST(CompanyinfoPostalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoPostalAddress.Address as varchar(2000))")
            sbSQL.Replace(", CAST(CompanyinfoOperationalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoOperationalAddress.Address as varchar(2000))")
            sbSQL.Replace(", [Companyinfo].PostalContact", "--, [Companyinfo].PostalContact")
            sbSQL.Replace(", [Companyinfo].OperationContact", "--, [Companyinfo].OperationContact")
            sbSQL.Replace(", [Companyinfo].TradingName", "--, [Companyinfo].TradingName")
            sbSQL.Replace(", [Companyinfo].TelephoneNo", "--, [Companyinfo].TelephoneNo")
            sbSQL.Replace(", [Companyinfo].FaxNo", "--, [Companyinfo].FaxNo")
            sbSQL.Replace(", [Companyinfo].EmailAddress", "--, [Companyinfo].EmailAddress")
            sbSQL.Replace(", [Companyinfo].ABN", "--, [Companyinfo].ABN")
            sbSQL.Replace(", [Companyinfo].WebAddress", "--, [Companyinfo].WebAddress")
            sbSQL.Replace(", '%SystemAuthorName%' as [SystemAuthorName]", "--, '%SystemAuthorName%' as [SystemAuthorName]")

            ' Last Year.
            If bReturnValue = False Then
                iLastYear = Format(Now(), "yyyy")
            Else
                iLastYear = Val(sGLPeriod.Substring(0, 4))
            End If
            ' For example, "202403" becomes "202303" for %LastYear%.
            sbSQL.Replace("%LastYear%", sGLPeriod.Replace(iLastYear, iLastYear - 1))

            sbSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)


            sbSQL.Append(vbCrLf)
            sbSQL.Append(" WHERE [FMS_Invoiceheader].[ID] = ")
            sbSQL.Append(iInvoiceID)

            sSQL = sbSQL.ToString

            GetDebtorFields_CreditNotes = typConnection.dbcConnector.GetDataView(sSQL)

            If GetDebtorFields_CreditNotes.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This method will be used get temlate fields (generic)
    ''' </summary>
    ''' <param name="enumExportMailTypeNumField1"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFields_Generic(ByVal enumExportMailTypeNumField1 As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As DataView
        ' An empty DataView is returned, rather than Nothing, when the type has no configured
        ' statement name.
        GetFields_Generic = New DataView

        Try

            ' Finds the EXPORT_MAILING_TYPE parameter whose NumField1 equals the enum value and
            ' takes its Value. That value is the SQL_Statements Name used on the next lines.
            Dim sTemp As String = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, enumExportMailTypeNumField1, ReturnTypes.Value, False, False)
            Dim sSQL As String = ""

            If sTemp = "" Then
                Exit Function
            End If

            ' The statement text is fetched by Name and the WHERE is appended directly. The stored
            ' query therefore must not already end in a WHERE or a trailing -- comment.
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sTemp), typConnection).SQL_Statement
            ' 1 = 3 is never true, so the query returns the statement's columns with no rows.
            sSQL &= " WHERE 1 = 3"

            ' Only the language and document tokens are filled; document IDs are set to -1, and
            ' the false WHERE means no rows return anyway.
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            sSQL = sSQL.Replace("%DocumentID%", -1)
            sSQL = sSQL.Replace("%DocumentID_2%", -1)

            GetFields_Generic = typConnection.dbcConnector.GetDataView(sSQL)

            ' Nothing or a missing Table means the query failed, and the failure is reported.
            If GetFields_Generic Is Nothing OrElse GetFields_Generic.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Resolves the sender address for a document and stores it in the template's
    ''' _DocumentSenderEmailAddress. The order is: a SenderID from the document query with its
    ''' stored email, then an Email column from that query, then the template's own Sender.
    ''' </summary>
    Public Shared Function GetDocumentSendersEmailAddress( _
        ByVal typEmailDocumentTemplate As cls_EmailDocumentTemplate, ByVal lDocumentID As Long, _
        ByVal typConnection As clsConnectionVars) As Boolean

        ' The method sets the _DocumentSenderEmailAddress property of the given template.
        typEmailDocumentTemplate._DocumentSenderEmailAddress = ""

        Try
            Dim sSQL As String = ""
            Dim dtsDocumentSender As DataSet
            Dim lDocumentSenderID As Long = Nothing
            Dim sDocumentSenderEmailAddress As String = ""

            ' No document, or no sender query on the template, returns False with the address left
            ' empty.
            If lDocumentID <= 0 Then
                Return False
            End If

            If typEmailDocumentTemplate._SQLGetDocumentSenderID.Trim = "" Then
                Return False
            End If

            sSQL = typEmailDocumentTemplate._SQLGetDocumentSenderID
            ' String.Replace is case-sensitive here, so the stored sender query must spell the
            ' token exactly as %DocumentID%.
            sSQL = sSQL.Replace("%DocumentID%", lDocumentID)

            dtsDocumentSender = typConnection.dbcConnector.GetDataSet(sSQL)

            With typConnection.dbcConnector
                dtsDocumentSender = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dtsDocumentSender)
                    Case TrueFalseErrorType.False
                        ' The returned columns decide the path. A SenderID column wins even if an
                        ' Email column is also present, while an Email column alone gives the
                        ' address directly with ID 0.
                        With dtsDocumentSender.Tables(0)
                            ' Proceed
                            If .Columns.Contains("SenderID") Then
                                ' The first row's SenderID is converted to the Long ID; a value
                                ' that cannot be converted ends in the catch.
                                lDocumentSenderID = dtsDocumentSender.Tables(0).Rows(0).Item("SenderID").ToString
                            ElseIf .Columns.Contains("Email") Then
                                lDocumentSenderID = 0
                                sDocumentSenderEmailAddress = dtsDocumentSender.Tables(0).Rows(0).Item("Email").ToString
                            End If
                        End With

                    Case TrueFalseErrorType.True
                        ' No sender found on the document.

                    Case Else
                        ' Error handled by datbase interface.
                        lDocumentSenderID = 0
                        Return False
                End Select
            End With

            ' A sender ID of 0 is treated as "no sender record" and moves on to the Email column
            ' or the template Sender.
            If lDocumentSenderID > 0 Then

                ' The sender reference type's eNum (NumField1 of the linked Param) identifies the
                ' record kind for clsEmail. A value of 0 means the template type has no sender
                ' reference type, so no lookup is possible.
                If typEmailDocumentTemplate._SenderReferenceTypeeNum = 0 Then
                    Return False
                End If

                Dim emColl As List(Of cls_Email)
                ' Addresses of the template's SenderEmailTypeID are tried first for the sender
                ' record.
                emColl = clsEmail.GetEmails(typEmailDocumentTemplate._SenderReferenceTypeeNum, lDocumentSenderID, typConnection, typEmailDocumentTemplate.SenderEmailTypeID)

                If emColl.Count = 0 Then

                    ' When no address of that type exists, the record's default addresses are
                    ' used. When neither gives a result, the method returns False.
                    emColl = clsEmail.GetDefaultEmails(typEmailDocumentTemplate._SenderReferenceTypeeNum, lDocumentSenderID, typConnection)

                    If emColl.Count = 0 Then
                        Return False
                    End If

                End If

                ' Set the address into returned email template data
                typEmailDocumentTemplate._DocumentSenderEmailAddress = emColl(0).EmailAddress.Trim

            ElseIf sDocumentSenderEmailAddress <> "" Then
                ' Set address from the document into returned email template data
                typEmailDocumentTemplate._DocumentSenderEmailAddress = sDocumentSenderEmailAddress.Trim

            ElseIf typEmailDocumentTemplate.Sender <> "" Then
                ' Set address from the template into returned email template data
                typEmailDocumentTemplate._DocumentSenderEmailAddress = typEmailDocumentTemplate.Sender

            Else
                ' There is no sender email address from the document or from the template
                Return False

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return True

    End Function

    Public Shared Function GetDocumentReceiverReferenceID( _
                            ByVal eEmailAndExportType As EnumEmailAndExportType, _
                            ByVal lDocumentID As Long, _
                            ByVal typConnection As clsConnectionVars) As Long

        ' Nothing for a Long is 0, and 0 is what comes back when no document, statement or row is
        ' found.
        Dim lDocumentReceiverReferenceID As Long = Nothing

        Try
            Dim lParamID As Long
            Dim sSQL As String = ""
            Dim dtsDocumentSender As DataSet

            If lDocumentID <= 0 Then Return Nothing

            ' NumField4 of the EXPORT_MAILING_TYPE parameter whose NumField1 equals the enum is
            ' the ID of the SQL_Statements row that finds the receiver.
            lParamID = Convert.ToInt64(clsParamVar.GetNumericValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, eEmailAndExportType, ManageParameters.ReturnTypes.NumField4, False, False))
            sSQL = clsGridInfo.GetSQLStatement("WHERE ID = " & lParamID, typConnection).SQL_Statement

            ' A blank statement means the type has no receiver query, so 0 is returned.
            If sSQL.Trim = "" Then
                Return Nothing
            End If

            ' This Replace uses text comparison, so %documentid% in any casing is filled. The
            ' sender method's String.Replace is case-sensitive.
            sSQL = Replace(sSQL, "%DocumentID%", lDocumentID, Compare:=CompareMethod.Text)
            dtsDocumentSender = typConnection.dbcConnector.GetDataSet(sSQL)

            With typConnection.dbcConnector
                dtsDocumentSender = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dtsDocumentSender)
                    Case TrueFalseErrorType.False
                        ' The first row's ReceiverID column is converted to the Long result; the
                        ' query must return a column with that exact name.
                        lDocumentReceiverReferenceID = dtsDocumentSender.Tables(0).Rows(0).Item("ReceiverID").ToString

                    Case TrueFalseErrorType.True
                        ' No receiver found.

                    Case Else
                        ' Error handled by datbase interface.
                        lDocumentReceiverReferenceID = Nothing

                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lDocumentReceiverReferenceID

    End Function

    ''' <summary>
    ''' This method will be used in reporting, get debtor fields for email templates for specific period
    ''' </summary>
    ''' <param name="sFieldsGetFrom"></param>
    ''' <param name="hstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDebtorFields_Statement(ByVal sFieldsGetFrom As String, ByVal hstData As Hashtable, _
                                           ByVal typConnection As clsConnectionVars) As DataView

        ' Like GetDebtorFields, but the debtor tokens are replaced from a fixed list of hstData
        ' keys instead of the grid info lines.
        GetDebtorFields_Statement = Nothing

        Try

            If Len(sFieldsGetFrom) = 0 Then Return Nothing

            Dim sSQL As String = ""
            Dim dvSQL As DataView
            Dim iLastYear As Integer = 0
            Dim iDebtorID As Long = 0

            Dim typFMS_GLCalendarPeriod As New cls_FMS_GL_Calendar
            Dim sGLPeriod As String = ""

            ' Fills the shared fax type cache on first use.
            If _lFaxTypeID = 0 Then
                _lFaxTypeID = Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID))
            End If
            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)
            dvSQL = typConnection.dbcConnector.GetDataView(sSQL)

            Dim bReturnValue As Boolean

            If dvSQL Is Nothing OrElse dvSQL.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
                Exit Function
            End If

            ' A missing statement gives message frmEmailTemplate_02 and Nothing.
            If dvSQL.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmEmailTemplate_02", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            sSQL = dvSQL.Item(0)("SQL_Statement").ToString

            'get period for debtor overdue, current
            bReturnValue = clsGL_CalendarFunction.GetGLPeriodID(Now, typFMS_GLCalendarPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
            ' Today's yyyyMM period is the fallback when the calendar has no current period, for
            ' example "202403" in March 2024.
            If bReturnValue = False Then
                sGLPeriod = Format(Now(), "yyyy") & Right("00" & Format(Now(), "MM"), 2)
            Else
                sGLPeriod = typFMS_GLCalendarPeriod.GLPeriod
            End If

            Dim sbSQLs As New System.Text.StringBuilder(sSQL)

            sbSQLs.Replace("%Current%", sGLPeriod)
            sbSQLs.Replace("%30Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            sbSQLs.Replace("%60Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            sbSQLs.Replace("%90Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            sbSQLs.Replace("%120Days%", clsDebtorTransaction.GetAdjustedPeriod(sGLPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))
            sbSQLs.Replace("%DebtorID%", iDebtorID)
            sbSQLs.Replace("%FaxTypeID%", _lFaxTypeID)
            ' Each token reads a fixed lower-case key from hstData, for example %DebtorNo% from
            ' "debtorno". A key that is absent becomes an empty name, and the casing of each token
            ' must match the stored query exactly.
            sbSQLs.Replace("%DebtorNo%", SQLBracketedName(hstData.Item("debtorno")))
            sbSQLs.Replace("%DebtorName%", SQLBracketedName(hstData.Item("debtorname")))
            sbSQLs.Replace("%PostalContactPerson%", SQLBracketedName(hstData.Item("postalcontactperson")))
            sbSQLs.Replace("%PostalAddress%", SQLBracketedName(hstData.Item("postaladdress")))
            sbSQLs.Replace("%OperationalContact%", SQLBracketedName(hstData.Item("operationalcontact")))
            sbSQLs.Replace("%OperationalAddress%", SQLBracketedName(hstData.Item("operationaladdress")))
            sbSQLs.Replace("%Telephone%", SQLBracketedName(hstData.Item("telephone")))
            sbSQLs.Replace("%FaxNo%", SQLBracketedName(hstData.Item("faxno")))
            sbSQLs.Replace("%Salesperson%", SQLBracketedName(hstData.Item("salesperson")))
            sbSQLs.Replace("%DateOpened%", SQLBracketedName(hstData.Item("dateopened")))
            sbSQLs.Replace("%DateClosed%", SQLBracketedName(hstData.Item("dateclosed")))
            sbSQLs.Replace("%CurrentBalance%", SQLBracketedName(hstData.Item("currentbalance")))
            sbSQLs.Replace("%TERMS%", SQLBracketedName(hstData.Item("terms")))
            sbSQLs.Replace("%CreditLimit%", SQLBracketedName(hstData.Item("creditlimit")))
            sbSQLs.Replace("%AccountStatus%", SQLBracketedName(hstData.Item("accountstatus")))
            sbSQLs.Replace("%SalesDiscountPercentage%", SQLBracketedName(hstData.Item("salesdiscountpercentage")))
            sbSQLs.Replace("%SettlementDiscountPercentage%", SQLBracketedName(hstData.Item("settlementdiscountpercentage")))
            sbSQLs.Replace("%ParentDebtor%", SQLBracketedName(hstData.Item("parentdebtor")))
            sbSQLs.Replace("%SalesArea%", SQLBracketedName(hstData.Item("salesarea")))
            sbSQLs.Replace("%CustGroup%", SQLBracketedName(hstData.Item("custgroup")))
            sbSQLs.Replace("%SalesGroup%", SQLBracketedName(hstData.Item("salesgroup")))
            sbSQLs.Replace("%PriceGroup%", SQLBracketedName(hstData.Item("pricegroup")))
            sbSQLs.Replace("%PriceLevel%", SQLBracketedName(hstData.Item("pricelevel")))
            sbSQLs.Replace("%DamageWaiver%", SQLBracketedName(hstData.Item("damagewaiver")))
            ' The overdue tokens take their descriptions from hstData; the period values for the
            ' ageing tokens were filled above.
            sbSQLs.Replace("%Overdue_Current%", SQLBracketedName(hstData.Item("overdue_current")))
            sbSQLs.Replace("%Overdue_30_Days%", SQLBracketedName(hstData.Item("overdue_30_days")))
            sbSQLs.Replace("%Overdue_60_Days%", SQLBracketedName(hstData.Item("overdue_60_days")))
            sbSQLs.Replace("%Overdue_90_Days%", SQLBracketedName(hstData.Item("overdue_90_days")))
            sbSQLs.Replace("%Overdue_120_Days%", SQLBracketedName(hstData.Item("overdue_120_days")))

            ' Stripped these mandatory fields as a customer request.
            sbSQLs.Replace(", Email.EmailAddress AS [%Email%]", "--, Email.EmailAddress AS [%Email%]")
            ' Drops the listed columns by commenting out their lines in the stored query, matched
            ' exactly and case-sensitively.
            sbSQLs.Replace(", [Companyinfo].name", "--, [Companyinfo].name")
            sbSQLs.Replace(", CAST(CompanyinfoPostalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoPostalAddress.Address as varchar(2000))")
            sbSQLs.Replace(", CAST(CompanyinfoOperationalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoOperationalAddress.Address as varchar(2000))")
            sbSQLs.Replace(", [Companyinfo].PostalContact", "--, [Companyinfo].PostalContact")
            sbSQLs.Replace(", [Companyinfo].OperationContact", "--, [Companyinfo].OperationContact")
            sbSQLs.Replace(", [Companyinfo].TradingName", "--, [Companyinfo].TradingName")
            sbSQLs.Replace(", [Companyinfo].TelephoneNo", "--, [Companyinfo].TelephoneNo")
            sbSQLs.Replace(", [Companyinfo].FaxNo", "--, [Companyinfo].FaxNo")
            sbSQLs.Replace(", [Companyinfo].EmailAddress", "--, [Companyinfo].EmailAddress")
            sbSQLs.Replace(", [Companyinfo].ABN", "--, [Companyinfo].ABN")
            sbSQLs.Replace(", [Companyinfo].WebAddress", "--, [Companyinfo].WebAddress")
            sbSQLs.Replace(", '%SystemAuthorName%' as [SystemAuthorName]", "--, '%SystemAuthorName%' as [SystemAuthorName]")

            ' Last Year.
            If bReturnValue = False Then
                iLastYear = Format(Now(), "yyyy")
            Else
                iLastYear = Val(sGLPeriod.Substring(0, 4))
            End If
            ' For example, "202403" becomes "202303" for %LastYear%.
            sbSQLs.Replace("%LastYear%", sGLPeriod.Replace(iLastYear, iLastYear - 1))
            sbSQLs.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            sbSQLs.Append(vbCrLf)
            sbSQLs.Append(" WHERE [Debtor].[ID] = ")
            sbSQLs.Append(iDebtorID)

            ' Set the found SQL
            sSQL = sbSQLs.ToString

            GetDebtorFields_Statement = typConnection.dbcConnector.GetDataView(sSQL)
            ' The result view is returned even when its Table is missing; the failure is only
            ' reported.
            If GetDebtorFields_Statement.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
            Else
                ' No need to do anything here.

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetPalletLoadFields(ByVal sFieldsGetFrom As String, ByVal hstData As Hashtable, ByVal typConnection As clsConnectionVars) As DataView
        ' Returns a view from a stored statement after field-token substitution. There are no
        ' period or telephone tokens in this path.
        GetPalletLoadFields = Nothing

        Try
            If Len(sFieldsGetFrom) = 0 Then Return Nothing

            Dim sSQL As String = ""
            Dim sbSQL As StringBuilder

            Dim iPalletID As Long = 0

            Dim sDBName As String = ""

            'Should get Pallet Fields Not Debtor Fields, it only gets another SQL statement.
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom), typConnection).SQL_Statement

            ' GetSQLStatement gives an empty SQL_Statement when the name is unknown, which leads
            ' to message frmEmailTemplate_02 and Nothing.
            If sSQL = "" Then
                typConnection.chlHandler.MLMsg_Handler("frmEmailTemplate_02", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            sbSQL = New StringBuilder(sSQL)

            Dim sFields As String

            Dim dtsFields As DataSet = clsGridInfo.GetGridInfoLines(sFieldsGetFrom, typConnection)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                                 typConnection.dbcConnector.GetErrorException, _
                                                                 MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    For dr = 0 To dtsFields.Tables(0).Rows.Count - 1

                        With dtsFields.Tables(0).Rows(dr)
                            sFields = "%" & .Item("DBFieldName") & "%"
                            sDBName = LCase(.Item("DBFieldName"))
                            ' The same grid-driven token replacement as the other field methods,
                            ' escaped for square brackets and empty when the key is missing.
                            sbSQL.Replace(sFields, SQLBracketedName(hstData.Item(sDBName)))

                        End With
                    Next
            End Select

            ' Stripped these mandatory fields as a customer request.
            sbSQL.Replace(", Email.EmailAddress AS [%Email%]", "--, Email.EmailAddress AS [%Email%]")
            ' Comments out the listed columns on their own lines, as in the debtor variants.
            sbSQL.Replace(", [Companyinfo].name", "--, [Companyinfo].name")
            sbSQL.Replace(", CAST(CompanyinfoPostalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoPostalAddress.Address as varchar(2000))")
            sbSQL.Replace(", CAST(CompanyinfoOperationalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoOperationalAddress.Address as varchar(2000))")
            sbSQL.Replace(", [Companyinfo].PostalContact", "--, [Companyinfo].PostalContact")
            sbSQL.Replace(", [Companyinfo].OperationContact", "--, [Companyinfo].OperationContact")
            sbSQL.Replace(", [Companyinfo].TradingName", "--, [Companyinfo].TradingName")
            sbSQL.Replace(", [Companyinfo].TelephoneNo", "--, [Companyinfo].TelephoneNo")
            sbSQL.Replace(", [Companyinfo].FaxNo", "--, [Companyinfo].FaxNo")
            sbSQL.Replace(", [Companyinfo].EmailAddress", "--, [Companyinfo].EmailAddress")
            sbSQL.Replace(", [Companyinfo].ABN", "--, [Companyinfo].ABN")
            sbSQL.Replace(", [Companyinfo].WebAddress", "--, [Companyinfo].WebAddress")
            sbSQL.Replace(", '%SystemAuthorName%' as [SystemAuthorName]", "--, '%SystemAuthorName%' as [SystemAuthorName]")

            ' Only the language token is filled before the filter is appended.
            sbSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            sbSQL.Append(vbCrLf)
            sbSQL.Append(" WHERE [WMS_PalletLoad].[ID] = ")
            sbSQL.Append(iPalletID)

            sSQL = sbSQL.ToString

            GetPalletLoadFields = typConnection.dbcConnector.GetDataView(sSQL)

            If GetPalletLoadFields.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     MsgBoxStyle.Critical)
            Else
                ' No need to do anything here.

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetDepotFields(ByVal sFieldsGetFrom As String, ByVal hstData As Hashtable, _
                                       ByVal typConnection As clsConnectionVars) As DataView

        ' Mirrors GetDebtorFields without the period tokens. An unknown statement gives message
        ' frmEmailTemplate_08.
        GetDepotFields = Nothing

        Try

            If Len(sFieldsGetFrom) = 0 Then Return Nothing

            Dim sSQL As String = ""
            Dim dvSQL As DataView
            Dim sbSQL As StringBuilder

            Dim iDepotID As Integer = 0

            Dim sDBName As String = ""

            ' The fax type cache is filled here as well, so %FaxTypeID% below has a value.
            If _lFaxTypeID = 0 Then
                _lFaxTypeID = Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID))
            End If

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)
            dvSQL = typConnection.dbcConnector.GetDataView(sSQL)

            If dvSQL Is Nothing OrElse dvSQL.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
                Exit Function
            End If

            ' A missing statement is reported with this path's own message key.
            If dvSQL.Count = 0 Then
                'Display Message If
                typConnection.chlHandler.MLMsg_Handler("frmEmailTemplate_08", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            sSQL = dvSQL.Item(0)("SQL_Statement").ToString

            sbSQL = New StringBuilder(sSQL)

            Dim sFields As String

            Dim dtsFields As DataSet = clsGridInfo.GetGridInfoLines(sFieldsGetFrom, typConnection)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    For dr = 0 To dtsFields.Tables(0).Rows.Count - 1

                        With dtsFields.Tables(0).Rows(dr)
                            sFields = "%" & .Item("DBFieldName") & "%"
                            sDBName = LCase(.Item("DBFieldName"))
                            ' Grid-driven token replacement with lower-cased hstData keys.
                            sbSQL.Replace(sFields, SQLBracketedName(hstData.Item(sDBName)))

                        End With
                    Next
            End Select

            ' The cached fax type is inserted after the field tokens, so a field token cannot
            ' replace it.
            sbSQL.Replace("%FaxTypeID%", _lFaxTypeID)

            ' Stripped these mandatory fields as a customer request.
            sbSQL.Replace(", Email.EmailAddress AS [%Email%]", "--, Email.EmailAddress AS [%Email%]")
            ' Drops the listed company and email columns by commenting out their lines.
            sbSQL.Replace(", [Companyinfo].name", "--, [Companyinfo].name")
            sbSQL.Replace(", CAST(CompanyinfoPostalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoPostalAddress.Address as varchar(2000))")
            sbSQL.Replace(", CAST(CompanyinfoOperationalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoOperationalAddress.Address as varchar(2000))")
            sbSQL.Replace(", [Companyinfo].PostalContact", "--, [Companyinfo].PostalContact")
            sbSQL.Replace(", [Companyinfo].OperationContact", "--, [Companyinfo].OperationContact")
            sbSQL.Replace(", [Companyinfo].TradingName", "--, [Companyinfo].TradingName")
            sbSQL.Replace(", [Companyinfo].TelephoneNo", "--, [Companyinfo].TelephoneNo")
            sbSQL.Replace(", [Companyinfo].FaxNo", "--, [Companyinfo].FaxNo")
            sbSQL.Replace(", [Companyinfo].EmailAddress", "--, [Companyinfo].EmailAddress")
            sbSQL.Replace(", [Companyinfo].ABN", "--, [Companyinfo].ABN")
            sbSQL.Replace(", [Companyinfo].WebAddress", "--, [Companyinfo].WebAddress")
            sbSQL.Replace(", '%SystemAuthorName%' as [SystemAuthorName]", "--, '%SystemAuthorName%' as [SystemAuthorName]")

            sbSQL.Append(vbCrLf)
            sbSQL.Append(" WHERE [TMS_Consignment].[ID] = ")
            sbSQL.Append(iDepotID)

            sSQL = sbSQL.ToString

            GetDepotFields = typConnection.dbcConnector.GetDataView(sSQL)

            If GetDepotFields.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetWebUserFields(ByVal sFieldsGetFrom As String, ByVal hstData As Hashtable, _
                                          ByVal typConnection As clsConnectionVars) As DataView

        ' Same flow as GetDepotFields; an unknown statement gives message frmEmailTemplate_10.
        GetWebUserFields = Nothing

        Try

            If Len(sFieldsGetFrom) = 0 Then Return Nothing

            Dim sSQL As String = ""
            Dim dvSQL As DataView
            Dim sbSQL As StringBuilder

            Dim iDepotID As Integer = 0

            Dim sDBName As String = ""

            ' Fills the shared fax type cache on first use.
            If _lFaxTypeID = 0 Then
                _lFaxTypeID = Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID))
            End If

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)

            dvSQL = typConnection.dbcConnector.GetDataView(sSQL)

            If dvSQL Is Nothing OrElse dvSQL.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)
                Exit Function
            End If

            ' A missing statement is reported with message frmEmailTemplate_10 and returns
            ' Nothing.
            If dvSQL.Count = 0 Then
                'Display Message If
                typConnection.chlHandler.MLMsg_Handler("frmEmailTemplate_10", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            sSQL = dvSQL.Item(0)("SQL_Statement").ToString

            sbSQL = New StringBuilder(sSQL)

            Dim sFields As String

            Dim dtsFields As DataSet = clsGridInfo.GetGridInfoLines(sFieldsGetFrom, typConnection)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    For dr = 0 To dtsFields.Tables(0).Rows.Count - 1

                        With dtsFields.Tables(0).Rows(dr)
                            sFields = "%" & .Item("DBFieldName") & "%"
                            sDBName = LCase(.Item("DBFieldName"))
                            ' Grid-driven replacement from hstData, bracket-escaped.
                            sbSQL.Replace(sFields, SQLBracketedName(hstData.Item(sDBName)))

                        End With
                    Next
            End Select

            ' The cached fax type goes in after the field tokens.
            sbSQL.Replace("%FaxTypeID%", _lFaxTypeID)

            ' Stripped these mandatory fields as a customer request.
            sbSQL.Replace(", Email.EmailAddress AS [%Email%]", "--, Email.EmailAddress AS [%Email%]")
            ' The same line-comment stripping of company and email columns.
            sbSQL.Replace(", [Companyinfo].name", "--, [Companyinfo].name")
            sbSQL.Replace(", CAST(CompanyinfoPostalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoPostalAddress.Address as varchar(2000))")
            sbSQL.Replace(", CAST(CompanyinfoOperationalAddress.Address as varchar(2000))", "--, CAST(CompanyinfoOperationalAddress.Address as varchar(2000))")
            sbSQL.Replace(", [Companyinfo].PostalContact", "--, [Companyinfo].PostalContact")
            sbSQL.Replace(", [Companyinfo].OperationContact", "--, [Companyinfo].OperationContact")
            sbSQL.Replace(", [Companyinfo].TradingName", "--, [Companyinfo].TradingName")
            sbSQL.Replace(", [Companyinfo].TelephoneNo", "--, [Companyinfo].TelephoneNo")
            sbSQL.Replace(", [Companyinfo].FaxNo", "--, [Companyinfo].FaxNo")
            sbSQL.Replace(", [Companyinfo].EmailAddress", "--, [Companyinfo].EmailAddress")
            sbSQL.Replace(", [Companyinfo].ABN", "--, [Companyinfo].ABN")
            sbSQL.Replace(", [Companyinfo].WebAddress", "--, [Companyinfo].WebAddress")
            sbSQL.Replace(", '%SystemAuthorName%' as [SystemAuthorName]", "--, '%SystemAuthorName%' as [SystemAuthorName]")

            sbSQL.Append(vbCrLf)
            sbSQL.Append(" WHERE [TMS_Consignment].[ID] = ")
            sbSQL.Append(iDepotID)

            sSQL = sbSQL.ToString

            GetWebUserFields = typConnection.dbcConnector.GetDataView(sSQL)

            If GetWebUserFields.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, _
                                                MsgBoxStyle.Critical)

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This method will be used to save RTF and HTML to server
    ''' </summary>
    ''' <param name="ioStream"></param>
    ''' <param name="sFileName"></param>
    ''' <param name="sServerFullPath"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveRTFHtmlToServer_ioStream(ByVal ioStream As MemoryStream, ByVal sFileName As String, ByVal sServerFullPath As String, ByVal typConnection As clsConnectionVars) As Boolean
        ' False is returned when building the file structure or saving it throws.
        SaveRTFHtmlToServer_ioStream = False

        Try
            Dim typFileStructure As New SystemPublicInterface.cls_FileStructure
            Dim sFilePath As String

            ' The file always goes to the configured email-template directory under sFileName, for
            ' example "12.rtf". That is the same directory and naming the loaders read from.
            sFilePath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection)

            typFileStructure.DirectoryFullPath = sFilePath
            ' MemoryStream.ToArray copies the whole buffer whatever the stream's current position,
            ' so the caller does not need to rewind first.
            typFileStructure.FileContent = ioStream.ToArray
            typFileStructure.Filename = sFileName

            ' The server interface's own result decides success.
            Return typConnection.chlHandler.ServerInterface.SaveFile(typFileStructure)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    Public Shared Function LoadRTF(ByVal sPath As String, ByVal typConnection As clsConnectionVars) As MemoryStream

        ' An empty stream is returned when the file is missing or the read throws, so callers
        ' always get a stream object back.
        LoadRTF = New MemoryStream

        Try
            Dim typFileStructure As SystemPublicInterface.cls_FileStructure

            ' sPath is a name relative to the email-template directory, for example "12.rtf"; the
            ' directory is prefixed here.
            sPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection) & sPath

            typFileStructure = typConnection.chlHandler.ServerInterface.GetFile(sPath)

            ' When the file is missing, the user sees message clsDocumentCreate_Save_6 with the
            ' full path.
            If Not typFileStructure.FileContent Is Nothing Then
                LoadRTF = New MemoryStream(typFileStructure.FileContent)
            Else
                typConnection.chlHandler.MLMsg_Handler("clsDocumentCreate_Save_6", MsgBoxStyle.Exclamation, New String() {sPath})
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value stays inside a quoted SQL text literal.
    ''' </summary>
    Private Shared Function SQLTextValue(ByVal oValue As Object) As String
        ' For example, it's becomes it''s. Nothing becomes an empty string through
        ' Convert.ToString.
        Return Convert.ToString(oValue).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Doubles closing brackets so the value stays inside a bracketed SQL name.
    ''' </summary>
    Private Shared Function SQLBracketedName(ByVal oValue As Object) As String
        ' For example, A]B becomes A]]B, so the value cannot close the bracketed identifier early.
        ' Nothing becomes an empty string.
        Return Convert.ToString(oValue).Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Returns the debtor's fax number: the first telephone whose active type has flagfield1 = 1.
    ''' Default numbers come first.
    ''' </summary>
    Friend Shared Function GetDefaultFaxNo(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
        GetDefaultFaxNo = ""

        Try
            Dim sSQL As String = ""
            Dim dsTemp As DataSet

            sSQL = "select top 1 t.TelephoneNo from telephone t"
            ' Telephone types are told apart by flagfield1 on the active type Param row: 1 here
            ' for fax, and 0 in GetDefaultTelephoneNo. Both restrict rows to reference type 6.
            sSQL &= " inner join param as Type on (t.telephoneTypeid = type.id and TYPE.ACTIVE = " & 1 & " and flagfield1 = " & 1 & " AND T.referenceType = " & 6 & ")"
            sSQL &= " WHERE t.ReferenceID = " & lDebtorID
            ' Sorting isdefault descending puts the default number first, so TOP 1 prefers it.
            ' Without a default, some matching number is still returned.
            sSQL &= " order by isdefault desc"

            With typConnection.dbcConnector
                dsTemp = .GetDataSet(sSQL)

                ' Error and empty results both give an empty string, which GetDebtor then inserts
                ' into the query as empty text.
                Select Case .DatasetIsEmpty(dsTemp)
                    Case DBConnector.TrueFalseErrorType.False
                        GetDefaultFaxNo = dsTemp.Tables(0).Rows(0).Item("TelephoneNo").ToString

                    Case DBConnector.TrueFalseErrorType.True
                        ' No fax number found.

                    Case Else
                        ' Error handled by datbase interface.
                        GetDefaultFaxNo = ""

                End Select
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns the debtor's first non-fax number (type flagfield1 = 0), with default numbers first.
    ''' </summary>
    Friend Shared Function GetDefaultTelephoneNo(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
        GetDefaultTelephoneNo = ""

        Try
            Dim sSQL As String = ""
            Dim dsTemp As DataSet

            sSQL = "select top 1 t.TelephoneNo from telephone t"
            ' flagfield1 = 0 is the only difference from the fax lookup.
            sSQL &= " inner join param as Type on (t.telephoneTypeid = type.id and TYPE.ACTIVE = " & 1 & " and flagfield1 = " & 0 & " AND T.referenceType = " & 6 & ")"
            sSQL &= " WHERE t.ReferenceID = " & lDebtorID
            sSQL &= " order by isdefault desc"

            With typConnection.dbcConnector
                dsTemp = .GetDataSet(sSQL)

                ' An empty result or an error gives an empty string.
                Select Case .DatasetIsEmpty(dsTemp)
                    Case DBConnector.TrueFalseErrorType.False
                        GetDefaultTelephoneNo = dsTemp.Tables(0).Rows(0).Item("TelephoneNo").ToString

                    Case DBConnector.TrueFalseErrorType.True
                        ' No telephone number found.

                    Case Else
                        ' Error handled by datbase interface.
                        GetDefaultTelephoneNo = ""

                End Select
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' The text passed in is a user ID, which GetSQL_User_Fullname reads with Val. The result is
    ''' the first column, Name, of the matching USER row, or an empty string.
    ''' </summary>
    Friend Shared Function GetUserFullName(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As String

        Dim typSystemNotes As New cls_SystemNotes
        GetUserFullName = ""

        Try

            Dim dtsSystemNotes As DataSet
            Dim sSQL As String = ""

            ' The SQL uses Val, so "12" and "12abc" both look up user 12, and a non-numeric value
            ' looks up user 0.
            sSQL = GetSQL_User_Fullname(sSearchClause, typConnection)

            dtsSystemNotes = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A failed query is reported and leaves the empty result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSystemNotes)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, _
                                            MsgBoxStyle.Critical)

                ' The first column of the first row is the name.
                Case TrueFalseErrorType.False
                    ' Proceed
                    GetUserFullName = dtsSystemNotes.Tables(0).Rows(0).Item(0)

                Case TrueFalseErrorType.True
                    GetUserFullName = ""

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Friend Shared Function GetSQL_User_Fullname(ByVal UserID As String, ByVal typConnection As clsConnectionVars) As String

        GetSQL_User_Fullname = String.Empty

        Try

            ' Val keeps the leading number only, so the ID is always inserted into the query as a
            ' number.
            GetSQL_User_Fullname = "SELECT Name FROM [USER] WHERE ID =" & Val(UserID)

        Catch ex As Exception
            ' On failure, the LogCriticalError call replaces the query.
            GetSQL_User_Fullname = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Update Email template record as inactive.
    ''' </summary>
    ''' <param name="lID">Template for ID.</param>
    ''' <param name="typConnection">Type, connection variables.</param>
    ''' <returns>True/False.</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTemplateFor_InActive(ByVal lID As Long, ByVal lTemplateID As Long, ByVal lUserID As Long, _
                                   ByVal typConnection As clsConnectionVars) As Boolean

        ' Used to store result.
        Dim bResult As Boolean = False

        ' Runs GetSQL_Update_EmailTemplateFor and reports a False from ExecSQL. This is the step
        ' that leaves one active template per type and user.
        Try

            ' SQL Statement.
            Dim sSQL As String = ""

            ' Get SQL
            sSQL = GetSQL_Update_EmailTemplateFor(lID, lTemplateID, lUserID, typConnection)

            ' Execute SQL.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A failed update is reported and its False returned.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, _
                                        MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return bResult

    End Function

    Friend Shared Function GetSQL_Update_EmailTemplateFor(ByVal lID As Long, ByVal lTemplateID As Long, ByVal lUserID As Long, _
                                      ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_EmailTemplateFor = ""

        Dim sReturn As String = ""

        Try

            ' Sets Active to 0 on every other template that has the same TemplateForID and the
            ' same TemplateUserID. Template lTemplateID itself is not touched. Templates of other
            ' users, including the shared user 0, keep their flag, matching the scope that
            ' IsExist_TemplateFor checks.
            sReturn = " UPDATE [EmailTemplate] "
            sReturn &= " SET "
            sReturn &= " [Active] = 0"
            sReturn &= " WHERE "
            sReturn &= " [TemplateForID] = " & lID
            sReturn &= " AND [TemplateUserID] = " & lUserID
            sReturn &= " AND [ID] <> " & lTemplateID

        Catch Ex As Exception
            ' On failure the LogCriticalError call is returned in place of the UPDATE.
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_Update_EmailTemplateFor = sReturn

    End Function

#End Region

#Region " IDisposable Support "

    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The class holds no resources, so both branches have nothing to release; the flag only
        ' records that Dispose ran.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Set after the checks, so repeated Dispose calls skip the body.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Calls the overridable Dispose with True, then suppresses finalization because there is
        ' no finalizer work to do.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
