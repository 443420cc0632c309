' Stores and renders document templates. SQL text for the [DocumentTemplate] table is built by
' string concatenation and run through typConnection.dbcConnector, and rows are mapped into
' cls_DocumentTemplate by Populate_DocumentTemplate. Rendering goes from GetDocumentTemplate by ID
' and reference, to the search-clause lookup, to LoadRTF, then to GetDebtor; GetDebtor fetches a
' stored statement from SQL_Statements, fills its %Name% placeholders and supplies mail-merge data
' to a RichEditControl that produces HTML. Other members copy template files between a local
' folder, a configured server directory and the temp folder. Failures go to chlHandler, and
' callers get empty or default results instead of exceptions.
Imports System.Text
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary
Imports clsCommonFunctions = DBConnector.clsCommonFunctions
Imports clsGridConfigFunctions = DBConnector.clsGridConfigFunctions
Imports System.IO
Imports SystemPublicInterface
Imports ICS_Enums
Imports AdvancedTextBox

Public Class clsDocumentTemplate
    Implements iGetDetails

    ''' <summary>
    ''' Fax telephone-type ID cached for every caller by GetDocumentTemplateMergeFields_Debtor. Zero
    ''' means not yet loaded, so a lookup that returns 0 is repeated on the next call. GetDebtor
    ''' does not use this cache and queries the parameter each time.
    ''' </summary>
    Private Shared _lFaxTypeID As Long

    ''' <summary>
    ''' Copies one row of the first table into a new cls_DocumentTemplate, reading columns by name
    ''' so the SELECT's column order does not matter; lRow picks the row and defaults to the first.
    ''' On an empty dataset the new object comes back untouched. On a dataset error or a failed
    ''' conversion (for example DBNull in a CLng column), the handler is called and the object is
    ''' returned as far as it was filled.
    ''' </summary>
    Public Shared Function Populate_DocumentTemplate(ByVal dtsDataset As DataSet, _
                                              ByVal typConnection As clsConnectionVars, _
                                              Optional ByVal lRow As Long = 0) As cls_DocumentTemplate
        Dim typDocumentTemplate As New cls_DocumentTemplate
        Dim dtrTemplate As DataRow

        Try
            ' DatasetIsEmpty reports three states. True (no rows) falls through with nothing
            ' copied, Error reports the connector's stored exception, and only the remaining case
            ' reads a row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' CInt narrows lRow, and an index beyond the row count throws into the Catch.
                    dtrTemplate = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With typDocumentTemplate
                        .ID = CLng(dtrTemplate.Item("ID"))
                        .GroupID = CLng(dtrTemplate.Item("GroupID"))
                        .CRMCategoryID = CLng(dtrTemplate.Item("CRMCategoryID"))
                        .CRMNoteID = CLng(dtrTemplate.Item("CRMNoteID"))
                        .Template_Code = dtrTemplate.Item("Template_Code").ToString
                        .Template_Name = dtrTemplate.Item("Template_Name").ToString
                        ' Active and SendAsOneEmail are cast straight from the stored values to
                        ' YesNoType, so the database values must match that enum's member values.
                        .Active = CType(dtrTemplate.Item("Active"), YesNoType)
                        .Template_Detail = dtrTemplate.Item("Template_Detail").ToString
                        .Subject = dtrTemplate.Item("Subject").ToString
                        .Sender = dtrTemplate.Item("Sender").ToString
                        .ReceiverEmailTypeID = CLng(dtrTemplate.Item("ReceiverEmailTypeID"))
                        .SendAsOneEmail = CType(dtrTemplate.Item("SendAsOneEmail"), YesNoType)
                    End With

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDocumentTemplate

    End Function

    ''' <summary>
    ''' Builds the UPDATE text and runs it with ExecSQL. When validation in
    ''' GetSQL_Update_DocumentTemplate fails, its empty string is still handed to ExecSQL after the
    ''' validation message has been shown.
    ''' </summary>
    Public Shared Function UpdateDocumentTemplate(ByVal typDocumentTemplate As cls_DocumentTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_Update_DocumentTemplate(typDocumentTemplate, typConnection)
            ' ExecSQL's Boolean becomes the method's result, and a False result is followed by
            ' reporting GetErrorException, the connector's stored failure.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same flow as UpdateDocumentTemplate but with the INSERT text. ID is not among the inserted
    ''' columns, and the passed object's ID is not refreshed afterwards.
    ''' </summary>
    Public Shared Function InsertDocumentTemplate(ByVal typDocumentTemplate As cls_DocumentTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_Insert_DocumentTemplate(typDocumentTemplate, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns an INSERT for every column except [ID], or an empty string after a message when
    ''' Template_Code or Template_Name is empty. Text columns go through Str2SQL, numeric IDs are
    ''' concatenated as numbers, and the two YesNoType fields are written as their CInt values. The
    ''' column list and the value list must stay in the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DocumentTemplate(ByVal typDocumentTemplate As cls_DocumentTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typDocumentTemplate
                ' Under VB string comparison Nothing equals "", so a Nothing code is rejected here
                ' too.
                If .Template_Code = "" Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Template_Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Template_Name = "" Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Template_Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Each fragment starts with a space so the concatenated pieces never run together.
                sSQL = " INSERT INTO [DocumentTemplate] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [GroupID] "
                sSQL = sSQL & ", [CRMCategoryID] "
                sSQL = sSQL & ", [CRMNoteID] "
                sSQL = sSQL & ", [Template_Code] "
                sSQL = sSQL & ", [Template_Name] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [Template_Detail] "
                sSQL = sSQL & ", [Subject] "
                sSQL = sSQL & ", [Sender] "
                sSQL = sSQL & ", [ReceiverEmailTypeID] "
                sSQL = sSQL & ", [SendAsOneEmail] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typDocumentTemplate.GroupID
                sSQL = sSQL & ", " & typDocumentTemplate.CRMCategoryID
                sSQL = sSQL & ", " & typDocumentTemplate.CRMNoteID
                sSQL = sSQL & ", " & (typConnection.dbcConnector.Str2SQL(.Template_Code))
                sSQL = sSQL & ", " & (typConnection.dbcConnector.Str2SQL(.Template_Name))
                ' CInt yields the enum's underlying number; for example, a YesNoType member whose
                ' value is 1 is written as 1.
                sSQL = sSQL & ", " & CInt(.Active)
                sSQL = sSQL & ", " & (typConnection.dbcConnector.Str2SQL(.Template_Detail))
                sSQL = sSQL & ", " & (typConnection.dbcConnector.Str2SQL(.Subject))
                sSQL = sSQL & ", " & (typConnection.dbcConnector.Str2SQL(.Sender))
                sSQL = sSQL & ", " & .ReceiverEmailTypeID
                sSQL = sSQL & ", " & CInt(.SendAsOneEmail)
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Uses the same validation and value formatting as the INSERT builder, writing every column
    ''' except [ID] and targeting the row whose [ID] equals the object's ID. An ID that matches no
    ''' row gives a statement that changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_DocumentTemplate(ByVal typDocumentTemplate As cls_DocumentTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typDocumentTemplate
                If .Template_Code = "" Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Template_Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Template_Name = "" Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Template_Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [DocumentTemplate] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [GroupID] = " & .GroupID
                sSQL = sSQL & ", [CRMCategoryID] = " & .CRMCategoryID
                sSQL = sSQL & ", [CRMNoteID] = " & .CRMNoteID
                sSQL = sSQL & ", [Template_Code] = " & (typConnection.dbcConnector.Str2SQL(.Template_Code))
                sSQL = sSQL & ", [Template_Name] = " & (typConnection.dbcConnector.Str2SQL(.Template_Name))
                sSQL = sSQL & ", [Active] = " & CInt(.Active)
                sSQL = sSQL & ", [Template_Detail] = " & (typConnection.dbcConnector.Str2SQL(.Template_Detail))
                sSQL = sSQL & ", [Subject] = " & (typConnection.dbcConnector.Str2SQL(.Subject))
                sSQL = sSQL & ", [Sender] = " & (typConnection.dbcConnector.Str2SQL(.Sender))
                sSQL = sSQL & ", [ReceiverEmailTypeID] = " & .ReceiverEmailTypeID
                sSQL = sSQL & ", [SendAsOneEmail] = " & CInt(.SendAsOneEmail)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; nothing here runs it, and no field other
    ''' than ID is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DocumentTemplate(ByVal typDocumentTemplate As cls_DocumentTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [DocumentTemplate] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typDocumentTemplate.ID
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the SELECT of all template columns and appends sCondition as is, so the caller
    ''' supplies the WHERE or ORDER BY keyword. An empty condition selects every template.
    ''' </summary>
    Public Shared Function GetSQL_DocumentTemplate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [GroupID] "
            sSQL = sSQL & ", [CRMCategoryID] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [CRMNoteID] "
            sSQL = sSQL & ", [Template_Code] "
            sSQL = sSQL & ", [Template_Name] "
            sSQL = sSQL & ", [Template_Detail] "
            sSQL = sSQL & ", [Subject] "
            sSQL = sSQL & ", [Sender] "
            sSQL = sSQL & ", [ReceiverEmailTypeID] "
            sSQL = sSQL & ", [SendAsOneEmail] "
            sSQL = sSQL & " FROM [DocumentTemplate] "
            ' The table name is followed by a space, so " WHERE [ID] = 5" yields "... FROM
            ' [DocumentTemplate]  WHERE [ID] = 5".
            sSQL = sSQL & sCondition

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Same query as GetSQL_DocumentTemplate, capped at three rows by TOP 3 and taking the same
    ''' verbatim condition, but its column list leaves out [Active]. Without an ORDER BY in
    ''' sCondition, which three rows come back is up to the database.
    ''' </summary>
    Public Shared Function GetTop3SQL_DocumentTemplate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT top 3 "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [GroupID] "
            sSQL = sSQL & ", [CRMCategoryID] "
            sSQL = sSQL & ", [CRMNoteID] "
            sSQL = sSQL & ", [Template_Code] "
            sSQL = sSQL & ", [Template_Name] "
            sSQL = sSQL & ", [Template_Detail] "
            sSQL = sSQL & ", [Subject] "
            sSQL = sSQL & ", [Sender] "
            sSQL = sSQL & ", [ReceiverEmailTypeID] "
            sSQL = sSQL & ", [SendAsOneEmail] "
            sSQL = sSQL & " FROM [DocumentTemplate] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the search-clause overload, so an unknown ID
    ''' yields the unfilled object from Populate_DocumentTemplate.
    ''' </summary>
    Public Shared Function GetDocumentTemplate(ByVal lDocumentTemplateID As Long, ByVal typConnection As clsConnectionVars) As cls_DocumentTemplate
        Dim typDocumentTemplate As New cls_DocumentTemplate

        Try
            ' For example, ID 12 gives the clause " WHERE [ID] = 12", which reaches
            ' GetSQL_DocumentTemplate unchanged.
            typDocumentTemplate = GetDocumentTemplate(" WHERE [ID] = " & lDocumentTemplateID, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDocumentTemplate

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first returned row; when several
    ''' templates match, the rest are ignored.
    ''' </summary>
    Public Shared Function GetDocumentTemplate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DocumentTemplate
        Dim typDocumentTemplate As New cls_DocumentTemplate
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_DocumentTemplate(typConnection, sSearchClause)
            ' GetDataSet's result goes straight to Populate_DocumentTemplate with the default row
            ' index 0.
            typDocumentTemplate = Populate_DocumentTemplate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDocumentTemplate
    End Function

    ''' <summary>
    ''' Loads the active template with the given ID and renders its RTF file, merged with one
    ''' debtor's data, into HTML. The file name is Template_Code plus .RTF, and the merge data comes
    ''' from GetDebtor for lReferenceID in the current GL period. The rendered HTML is inserted at
    ''' the start of _TemplateContent_HTML on the returned object. An inactive or missing template
    ''' gives an empty code and therefore the file name ".RTF".
    ''' </summary>
    Public Shared Function GetDocumentTemplate(ByVal lDocumentTemplateID As Long, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars) As cls_DocumentTemplate
        Dim typDocumentTemplate As New cls_DocumentTemplate

        Try

            Dim typDocumentTemplateWithContent As New cls_DocumentTemplate

            Dim sFilename As String = ""
            Dim dtvDebtor As DataView
            Dim sFieldsGetFrom As String

            ' The RichEditControl is never shown here; it serves as the merge engine, and the
            ' Using block disposes it once the HTML has been taken.
            Dim rtxTemplate As New DevExpress.XtraRichEdit.RichEditControl

            Using rtxTemplate

                GC.Collect()
                GC.Collect()

                ' Active = 1 leaves out inactive templates, unlike the single-ID overload above.
                typDocumentTemplateWithContent = GetDocumentTemplate(" WHERE Active = " & 1 & _
                                                                                " AND ID = " & lDocumentTemplateID, typConnection)

                GC.Collect()
                GC.Collect()

                sFilename = typDocumentTemplateWithContent.Template_Code & ".RTF"

                Dim typGLPeriod As New cls_FMS_GL_Calendar
                ' The Boolean result of the period lookup is not checked here. If GLPeriod is left
                ' blank, GetDebtor returns Nothing and the document loads without merge data.
                clsGL_CalendarFunction.GetGLPeriodID(Now, typGLPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)

                ' Reads the TEMPLATE_GROUP parameter for the debtor group; GetDebtor uses the
                ' returned text as the Name key into SQL_Statements.
                sFieldsGetFrom = clsParamVar.GetValue(typConnection, "TEMPLATE_GROUP", ManageParameters.ReturnTypes.NumField1, EnumTemplateGroup.Debtor, ManageParameters.ReturnTypes.ID, False, False)

                dtvDebtor = GetDebtor(lReferenceID, typGLPeriod.GLPeriod, sFieldsGetFrom, _
                                        InitialiseDebtorFieldMatch(typConnection), _
                                        InitialiseCompanyInfoFieldMatch(typConnection), _
                                        typConnection.chlHandler.UserID, typConnection)

                GC.Collect()
                GC.Collect()

                ' The control is not placed on a form here, so it gets its own BindingContext for
                ' the mail-merge data source to bind through; both are cleared again after
                ' rendering.
                rtxTemplate.BindingContext = New BindingContext
                ' Date merge fields are formatted with the current culture's date and time
                ' pattern.
                rtxTemplate.Options.Fields.UseCurrentCultureDateTimeFormat = True

                ' When GetDebtor returns Nothing (zero reference ID, blank period or an early
                ' failure), no data source is set and the fields stay unmerged.
                If Not IsNothing(dtvDebtor) Then
                    rtxTemplate.Options.MailMerge.DataSource = dtvDebtor
                End If

                ' Passing True makes LoadRTF read the file straight from the file system through
                ' GetFile rather than through ServerInterface. On any failure it returns an empty
                ' stream.
                rtxTemplate.LoadDocument(CType(LoadRTF(sFilename, typConnection, True), Stream), DevExpress.XtraRichEdit.DocumentFormat.Rtf)
                ' ViewMergedData shows field results from the data source instead of field codes,
                ' so the HtmlText read below carries the merged values.
                rtxTemplate.Options.MailMerge.ViewMergedData = True

                If Not IsNothing(rtxTemplate.Text) Then
                    ' Only HtmlText is kept. It is inserted at position 0, so it comes before
                    ' anything already in _TemplateContent_HTML.
                    typDocumentTemplateWithContent._TemplateContent_HTML.Insert(0, rtxTemplate.HtmlText)
                End If

                ' Detaching the data source and binding context before disposal releases the
                ' DataView from the control.
                rtxTemplate.BindingContext = Nothing
                rtxTemplate.Options.MailMerge.DataSource = Nothing

                dtvDebtor = Nothing

                ' The object returned is the one loaded from the database, so its other fields
                ' hold the stored template values.
                typDocumentTemplate = typDocumentTemplateWithContent

            End Using

            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDocumentTemplate

    End Function

    ''' <summary>
    ''' Passes only when the template has an ID of at least 1 and a non-blank Sender. Each failure
    ''' shows a multilingual message (keys EmailTemplate_19 and EmailTemplate_2, the second given
    ''' the Invoice type name) and returns False. A Nothing Sender throws on Trim and is reported
    ''' through the Catch, which also yields False.
    ''' </summary>
    Public Shared Function ValidateDocumentTemplate(ByVal typDocumentTemplate As cls_DocumentTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            With typDocumentTemplate
                If .ID < 1 Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_19")), MsgBoxStyle.Critical)
                    Return bResult
                End If

                If .Sender.Trim = "" Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_2", EnumEmailAndExportType.Invoice.ToString)), MsgBoxStyle.Critical)
                    Return bResult
                End If

                bResult = True
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Turns the DOCUMENT_DEBTOR_FIELD_MATCH parameter rows into a map from lowercased Code to
    ''' Description, used by GetDebtor and GetDocumentTemplateMergeFields_Debtor for their
    ''' placeholders. Lowercasing makes the lookup independent of how codes are typed. An empty or
    ''' failed parameter read leaves the map empty, so every debtor placeholder is then replaced by
    ''' nothing.
    ''' </summary>
    Public Shared Function InitialiseDebtorFieldMatch(ByVal typConnection As clsConnectionVars) As Hashtable
        Dim hstData As New Hashtable
        Try
            Dim dtsResult As DataSet = typConnection.prmParameters.GetParamDataset("DOCUMENT_DEBTOR_FIELD_MATCH", True, False)
            Dim dtb As DataTable

            With dtsResult
                If typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = TrueFalseErrorType.False Then
                    dtb = .Tables(0)

                    For lCount As Integer = 0 To dtb.Rows.Count - 1
                        ' Assigning through Item adds or overwrites, so a later row with a
                        ' duplicate code replaces the earlier one instead of raising an error.
                        hstData.Item(dtb.Rows(lCount).Item("Code").ToString.ToLower) = dtb.Rows(lCount).Item("Description").ToString
                    Next

                    dtb = Nothing

                End If
            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return hstData

    End Function

    ''' <summary>
    ''' Same mapping as InitialiseDebtorFieldMatch but read from DOCUMENT_COMPANY_INFO_FIELD_MATCH;
    ''' it feeds the %Company...% placeholders in GetDebtor.
    ''' </summary>
    Public Shared Function InitialiseCompanyInfoFieldMatch(ByVal typConnection As clsConnectionVars) As Hashtable
        Dim hstData As New Hashtable
        Try
            Dim dtsResult As DataSet = typConnection.prmParameters.GetParamDataset("DOCUMENT_COMPANY_INFO_FIELD_MATCH", True, False)
            Dim dtb As DataTable

            With dtsResult
                If typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = TrueFalseErrorType.False Then

                    dtb = .Tables(0)

                    For lCount As Integer = 0 To dtb.Rows.Count - 1
                        hstData.Item(dtb.Rows(lCount).Item("Code").ToString.ToLower) = dtb.Rows(lCount).Item("Description").ToString
                    Next

                    dtb = Nothing

                End If
            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return hstData

    End Function

    ''' <summary>
    ''' Lookup behind the iGetDetails interface. It delegates to clsCommonFunctions.GetDetail
    ''' against the DocumentTemplate table, with Template_Code as the code column and Template_Name
    ''' as the description, and fills the ByRef ID, code and description. An exception is reported
    ''' and False is returned.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                               ByRef sCode As String, _
                               ByRef sDescription As String, _
                               ByVal sSearch1 As String, _
                               ByVal sSearch2 As String, _
                               ByVal eSearch As AdvancedTextBox.eSearchField, _
                               ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "DocumentTemplate", "Template_Code", "Template_Name", False, "", chlHandler, "")
        Catch ex As Exception
            Call chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Checks whether another template already uses the code; the search leaves out the row with
    ''' lExceptID, so passing a template's own ID lets it keep its code. It relies on the first
    ''' matched row's ID being positive, since no match returns the unfilled object from
    ''' Populate_DocumentTemplate.
    ''' </summary>
    Public Shared Function IsExist_DocumentTemplate(ByVal typConnection As clsConnectionVars, ByVal sCode As String, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bResult As Boolean = False

        Try
            ' Str2SQL formats the code as an SQL text value, while lExceptID is concatenated as a
            ' number.
            If GetDocumentTemplate(" WHERE [Template_Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then
                bResult = True
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Produces one debtor's merge data. It fetches the statement stored in SQL_Statements under
    ''' sFieldsGetFrom and fills every %Name% placeholder with period, ID, phone, user and
    ''' field-match values. It then appends a filter on [Debtor].[ID], runs the query and formats
    ''' the first row's floating-point and decimal columns. It returns Nothing at once for debtor ID
    ''' 0 or a blank period, and also when the statement lookup fails.
    ''' </summary>
    Public Shared Function GetDebtor(ByVal lDebtorID As Long, ByVal sPeriod As String, ByVal sFieldsGetFrom As String, ByVal hstData As Hashtable, ByVal hstCompanyInfoData As Hashtable, ByVal UserID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvResult As DataView = Nothing
        Dim lYear As Integer
        Dim sDefaultFaxNo As String = ""
        Dim sDefaultTelephoneNo As String = ""

        Try
            ' Or evaluates both sides, so a Nothing sPeriod throws on Trim and is reported by the
            ' Catch, which returns Nothing.
            If lDebtorID = 0 Or sPeriod.Trim = "" Then
                Return Nothing
            End If
            Dim sSQL As String = ""
            Dim dtvDataView As DataView

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sFieldsGetFrom)
            dtvDataView = typConnection.dbcConnector.GetDataView(sSQL)

            ' DatasetIsEmpty is given the DataView's parent DataSet. The error and no-row cases
            ' each report and return Nothing; only a found row supplies the statement text.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtvDataView.Table.DataSet)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return dtvResult
                Case TrueFalseErrorType.True
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "SQL Statement for Document Template Debtor not found.", MsgBoxStyle.Critical)
                    Return dtvResult
                Case TrueFalseErrorType.False
                    ' Only the first row's SQL_Statement is used if the name is stored more than
                    ' once.
                    sSQL = dtvDataView.Item(0).Item("SQL_Statement").ToString()
            End Select

            ' Replacements on the StringBuilder act on every occurrence of each placeholder. Each
            ' token keeps its closing %, so %Current% does not touch %CurrentBalance%.
            Dim sbSQL As New StringBuilder(sSQL)

            sbSQL.Replace("%Current%", sPeriod)
            ' The ageing placeholders receive periods shifted back from sPeriod by
            ' GetAdjustedPeriod, one for each ageing bucket.
            sbSQL.Replace("%30Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            sbSQL.Replace("%60Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            sbSQL.Replace("%90Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            sbSQL.Replace("%120Days%", clsDebtorTransaction.GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))

            sbSQL.Replace("%DebtorID%", CStr(lDebtorID))
            ' Looks up the fax telephone-type parameter afresh on every call. Val followed by CStr
            ' turns the returned ID into plain digits, giving 0 when it is not numeric.
            sbSQL.Replace("%FaxTypeID%", CStr(Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.ID))))

            sDefaultFaxNo = GetDefaultFaxNo(lDebtorID, typConnection)
            ' The default numbers are escaped for use inside a quoted SQL literal; for example,
            ' 12'3 becomes 12''3.
            sbSQL.Replace("%Get_Default_Fax_Nbr%", EscapeSQLLiteralText(sDefaultFaxNo))

            sDefaultTelephoneNo = GetDefaultTelephoneNo(lDebtorID, typConnection)
            sbSQL.Replace("%Get_Default_Telephone_Nbr%", EscapeSQLLiteralText(sDefaultTelephoneNo))

            ' The first four characters of sPeriod are taken as the year. Val gives 0 for a
            ' non-numeric start, and a period shorter than four characters throws into the Catch.
            lYear = CInt(Val(sPeriod.Substring(0, 4)))

            ' %LastYear% is sPeriod with every occurrence of the year text swapped for the
            ' previous year; for example, period 123406 gives year 1234 and becomes 123306.
            sbSQL.Replace("%LastYear%", sPeriod.Replace(CStr(lYear), CStr(lYear - 1)))
            sbSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)
            ' The numeric user ID is passed as GetUserFullName's search value, which ends up after
            ' WHERE ID =, and the resulting name is quote-escaped like the phone numbers.
            sbSQL.Replace("%SystemAuthorName%", EscapeSQLLiteralText(GetUserFullName(CStr(UserID), typConnection)))

            ' Field-match descriptions are substituted unescaped, as SQL text. A code missing from
            ' hstData yields Nothing, which StringBuilder.Replace treats as empty, so the
            ' placeholder is simply removed.
            sbSQL.Replace("%DebtorNo%", hstData.Item("debtorno"))
            sbSQL.Replace("%DebtorName%", hstData.Item("debtorname"))
            sbSQL.Replace("%PostalContactPerson%", hstData.Item("postalcontactperson"))
            sbSQL.Replace("%PostalAddress%", hstData.Item("postaladdress"))
            sbSQL.Replace("%OperationalContact%", hstData.Item("operationalcontact"))
            sbSQL.Replace("%OperationalAddress%", hstData.Item("operationaladdress"))
            sbSQL.Replace("%Email%", hstData.Item("email"))
            sbSQL.Replace("%Telephone%", hstData.Item("telephone"))
            sbSQL.Replace("%FaxNo%", hstData.Item("faxno"))
            sbSQL.Replace("%Salesperson%", hstData.Item("salesperson"))
            sbSQL.Replace("%DateOpened%", hstData.Item("dateopened"))
            sbSQL.Replace("%DateClosed%", hstData.Item("dateclosed"))
            sbSQL.Replace("%CurrentBalance%", hstData.Item("currentbalance"))
            sbSQL.Replace("%TERMS%", hstData.Item("terms"))
            sbSQL.Replace("%CreditLimit%", hstData.Item("creditlimit"))
            sbSQL.Replace("%AccountStatus%", hstData.Item("accountstatus"))
            sbSQL.Replace("%SalesDiscountPercentage%", hstData.Item("salesdiscountpercentage"))
            sbSQL.Replace("%SettlementDiscountPercentage%", hstData.Item("settlementdiscountpercentage"))
            sbSQL.Replace("%ParentDebtor%", hstData.Item("parentdebtor"))
            sbSQL.Replace("%SalesArea%", hstData.Item("salesarea"))
            sbSQL.Replace("%CustGroup%", hstData.Item("custgroup"))
            sbSQL.Replace("%SalesGroup%", hstData.Item("salesgroup"))
            sbSQL.Replace("%PriceGroup%", hstData.Item("pricegroup"))
            sbSQL.Replace("%PriceLevel%", hstData.Item("pricelevel"))
            sbSQL.Replace("%DamageWaiver%", hstData.Item("damagewaiver"))
            sbSQL.Replace("%Overdue_Current%", hstData.Item("overdue_current"))
            sbSQL.Replace("%Overdue_30_Days%", hstData.Item("overdue_30_days"))
            sbSQL.Replace("%Overdue_60_Days%", hstData.Item("overdue_60_days"))
            sbSQL.Replace("%Overdue_90_Days%", hstData.Item("overdue_90_days"))
            sbSQL.Replace("%Overdue_120_Days%", hstData.Item("overdue_120_days"))

            sbSQL.Replace("%CompanyName%", hstCompanyInfoData.Item("companyname"))
            sbSQL.Replace("%CompanyPostalAddress%", hstCompanyInfoData.Item("companypostaladdress"))
            ' Keys must match these lowercase literals exactly. The operational-address
            ' placeholder reads the key companyoperationaddress, so the parameter code must be
            ' entered in that form.
            sbSQL.Replace("%CompanyOperationalAddress%", hstCompanyInfoData.Item("companyoperationaddress"))
            sbSQL.Replace("%CompanyPostalContact%", hstCompanyInfoData.Item("companypostalcontact"))
            sbSQL.Replace("%CompanyOperationContact%", hstCompanyInfoData.Item("companyoperationcontact"))
            sbSQL.Replace("%CompanyTradingName%", hstCompanyInfoData.Item("companytradingname"))
            sbSQL.Replace("%CompanyTelephoneNo%", hstCompanyInfoData.Item("companytelephoneno"))
            sbSQL.Replace("%CompanyFaxNo%", hstCompanyInfoData.Item("companyfaxno"))
            sbSQL.Replace("%CompanyEmailAddress%", hstCompanyInfoData.Item("companyemailaddress"))
            sbSQL.Replace("%CompanyABN%", hstCompanyInfoData.Item("companyabn"))
            sbSQL.Replace("%CompanyWebAddress%", hstCompanyInfoData.Item("companywebaddress"))

            ' The filter goes on a new line, so a trailing -- comment in the stored text cannot
            ' swallow it. The stored statement must end where a WHERE clause may follow and must
            ' refer to a table named [Debtor].
            sbSQL.Append(vbNewLine)
            sbSQL.Append(" WHERE [Debtor].[ID] = ")
            sbSQL.Append(lDebtorID)
            sSQL = sbSQL.ToString

            dtvResult = typConnection.dbcConnector.GetDataView(sSQL)

            ' A failed query shows as a DataView without a table; the connector's last exception
            ' is reported and the view is still returned.
            If dtvResult.Table Is Nothing Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvResult.Count > 0 Then
                    ' Only the first row is rewritten. Double, Single and Decimal columns get 0
                    ' for DBNull; otherwise the value is passed through FormatNumber with the
                    ' DecimalTwo format and stored back into the same column. Later rows keep
                    ' their raw values.
                    For lCount As Integer = 0 To dtvResult.Table.Columns.Count - 1
                        Select Case dtvResult.Table.Columns.Item(lCount).DataType.Name
                            Case "Double", "Single", "Decimal"
                                If IsDBNull(dtvResult.Item(0).Item(lCount)) Then
                                    dtvResult.Item(0).Item(lCount) = 0
                                Else
                                    dtvResult.Item(0).Item(lCount) = typConnection.mlpProcessor.FormatNumber(CDbl(dtvResult.Item(0).Item(lCount)), "DecimalTwo")
                                End If
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvResult
    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal (a'b becomes
    ''' a''b); Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeSQLLiteralText(ByVal sValue As String) As String
        If sValue Is Nothing Then
            Return ""
        End If
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds the merge-field column set for a debtor statement without any real debtor. The
    ''' statement named sGridConfigName is filled much as in GetDebtor, but the debtor ID is 0, the
    ''' company and author columns are commented out, and no phone or author values are substituted.
    ''' The appended filter [Debtor].[ID] = 0 is mainly useful for its column layout, and no numeric
    ''' formatting is applied.
    ''' </summary>
    Public Shared Function GetDocumentTemplateMergeFields_Debtor(ByVal sGridConfigName As String, _
                                                                 ByVal hstData As Hashtable, _
                                                                 ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvResult As DataView = Nothing
        Dim lYear As Integer

        Dim bPeriodStatusFound As Boolean

        Try
            If sGridConfigName.Trim = "" Then
                Return Nothing
            End If
            Dim sSQL As String = ""
            Dim dtvDataView As DataView

            Dim lDebtorID As Long = 0
            Dim typGLPeriod As New cls_FMS_GL_Calendar
            Dim sCurrentPeriod As String = ""

            If _lFaxTypeID = 0 Then
                ' Fetched once and kept in the shared field for later calls by any caller.
                _lFaxTypeID = CLng(Val(typConnection.prmParameters.GetParamID("TELEPHONE_TYPE", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.ID)))
            End If

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridConfigName)
            dtvDataView = typConnection.dbcConnector.GetDataView(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtvDataView.Table.DataSet)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return dtvResult
                Case TrueFalseErrorType.True
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "SQL Statement for Document Template Debtor not found.", MsgBoxStyle.Critical)
                    Return dtvResult
                Case TrueFalseErrorType.False
                    sSQL = dtvDataView.Item(0).Item("SQL_Statement").ToString()
            End Select

            ' Here the period lookup's result is used. Without a period, the clock supplies a
            ' yyyyMM string: for month 3, Format$ gives "03", and Right$ keeps the last two
            ' characters of "0003", which is 03.
            bPeriodStatusFound = clsGL_CalendarFunction.GetGLPeriodID(Now, typGLPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus)
            If Not bPeriodStatusFound Then
                sCurrentPeriod = Format$(Now, "yyyy") & Right$("00" & Format$(Now, "MM"), 2)
            Else
                sCurrentPeriod = typGLPeriod.GLPeriod
            End If

            Dim sbSQL As New StringBuilder(sSQL)

            sbSQL.Replace("%Current%", sCurrentPeriod)
            sbSQL.Replace("%30Days%", clsDebtorTransaction.GetAdjustedPeriod(sCurrentPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            sbSQL.Replace("%60Days%", clsDebtorTransaction.GetAdjustedPeriod(sCurrentPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            sbSQL.Replace("%90Days%", clsDebtorTransaction.GetAdjustedPeriod(sCurrentPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            sbSQL.Replace("%120Days%", clsDebtorTransaction.GetAdjustedPeriod(sCurrentPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))

            ' lDebtorID is still 0 at this point, so %DebtorID% also becomes 0.
            sbSQL.Replace("%DebtorID%", CStr(lDebtorID))
            sbSQL.Replace("%FaxTypeID%", CStr(_lFaxTypeID))
            sbSQL.Replace("%DebtorNo%", hstData.Item("debtorno"))
            sbSQL.Replace("%DebtorName%", hstData.Item("debtorname"))
            sbSQL.Replace("%PostalContactPerson%", hstData.Item("postalcontactperson"))
            sbSQL.Replace("%PostalAddress%", hstData.Item("postaladdress"))
            sbSQL.Replace("%OperationalContact%", hstData.Item("operationalcontact"))
            sbSQL.Replace("%OperationalAddress%", hstData.Item("operationaladdress"))
            sbSQL.Replace("%Email%", hstData.Item("email"))
            sbSQL.Replace("%Telephone%", hstData.Item("telephone"))
            sbSQL.Replace("%FaxNo%", hstData.Item("faxno"))
            sbSQL.Replace("%Salesperson%", hstData.Item("salesperson"))
            sbSQL.Replace("%DateOpened%", hstData.Item("dateopened"))
            sbSQL.Replace("%DateClosed%", hstData.Item("dateclosed"))
            sbSQL.Replace("%CurrentBalance%", hstData.Item("currentbalance"))
            sbSQL.Replace("%TERMS%", hstData.Item("terms"))
            sbSQL.Replace("%CreditLimit%", hstData.Item("creditlimit"))
            sbSQL.Replace("%AccountStatus%", hstData.Item("accountstatus"))
            sbSQL.Replace("%SalesDiscountPercentage%", hstData.Item("salesdiscountpercentage"))
            sbSQL.Replace("%SettlementDiscountPercentage%", hstData.Item("settlementdiscountpercentage"))
            sbSQL.Replace("%ParentDebtor%", hstData.Item("parentdebtor"))
            sbSQL.Replace("%SalesArea%", hstData.Item("salesarea"))
            sbSQL.Replace("%CustGroup%", hstData.Item("custgroup"))
            sbSQL.Replace("%SalesGroup%", hstData.Item("salesgroup"))
            sbSQL.Replace("%PriceGroup%", hstData.Item("pricegroup"))
            sbSQL.Replace("%PriceLevel%", hstData.Item("pricelevel"))
            sbSQL.Replace("%DamageWaiver%", hstData.Item("damagewaiver"))
            sbSQL.Replace("%Overdue_Current%", hstData.Item("overdue_current"))
            sbSQL.Replace("%Overdue_30_Days%", hstData.Item("overdue_30_days"))
            sbSQL.Replace("%Overdue_60_Days%", hstData.Item("overdue_60_days"))
            sbSQL.Replace("%Overdue_90_Days%", hstData.Item("overdue_90_days"))
            sbSQL.Replace("%Overdue_120_Days%", hstData.Item("overdue_120_days"))

            ' Each company column is disabled by prefixing its exact text with --, which comments
            ' out the rest of that line. This takes effect only when the stored statement contains
            ' the fragment with the same spelling and case, because StringBuilder.Replace is
            ' case-sensitive, and only when the fragment is the last item on its line.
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

            ' The author column is commented out as well, so %SystemAuthorName% is never filled
            ' here.
            sbSQL.Replace(", '%SystemAuthorName%' as [SystemAuthorName]", "--, '%SystemAuthorName%' as [SystemAuthorName]")

            ' When no period was found, the year comes from the clock to match the fallback period
            ' built above, so %LastYear% still shifts the right digits.
            If Not bPeriodStatusFound Then
                lYear = CInt(Format$(Now, "yyyy"))
            Else
                lYear = CInt(Val(sCurrentPeriod.Substring(0, 4)))
            End If

            sbSQL.Replace("%LastYear%", sCurrentPeriod.Replace(CStr(lYear), CStr(lYear - 1)))
            sbSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)

            ' Same trailing filter as GetDebtor, here always for ID 0.
            sbSQL.Append(vbNewLine)
            sbSQL.Append(" WHERE [Debtor].[ID] = ")
            sbSQL.Append(lDebtorID)
            sSQL = sbSQL.ToString

            dtvResult = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvResult.Table Is Nothing Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvResult
    End Function

    ''' <summary>
    ''' Runs any stored statement by name after optional text substitution. The statement is read
    ''' from SQL_Statements and trimmed, and each key of hstInternalVariable is replaced by its
    ''' value. An empty name, a missing or blank statement, or a lookup error returns Nothing; in
    ''' the error case the grid config name is appended to the reported method name.
    ''' </summary>
    Public Shared Function GetGridConfigDataViewForDocumentTemplate(ByVal sGridConfigName As String, _
                                                                    ByVal typConnection As clsConnectionVars, _
                                                                    Optional ByVal hstInternalVariable As Hashtable = Nothing) As DataView
        Dim dtvResult As DataView = Nothing
        Try
            If sGridConfigName.Trim = "" Then
                Return dtvResult
            End If
            Dim sSQL As String = ""

            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridConfigName)
            Dim dtvDataView As DataView = typConnection.dbcConnector.GetDataView(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtvDataView.Table.DataSet)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & "[" & sGridConfigName & "]", typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return dtvResult
                Case TrueFalseErrorType.True
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "SQL Statement in Grid Config [" & sGridConfigName & "] cannot be found.", MsgBoxStyle.Critical)
                    Return dtvResult
                Case TrueFalseErrorType.False
                    ' Trimming makes a whitespace-only statement count as blank in the check
                    ' below.
                    sSQL = dtvDataView.Item(0).Item("SQL_Statement").ToString().Trim
            End Select

            If sSQL = "" Then Return dtvResult

            If Not hstInternalVariable Is Nothing Then
                For Each sField As String In hstInternalVariable.Keys
                    ' VB Replace with count -1 and CompareMethod.Text replaces every occurrence
                    ' regardless of case, and CStr turns a Nothing value into an empty string.
                    ' Keys are applied in the Hashtable's enumeration order, which is unspecified,
                    ' so a key that is part of another key can affect the result.
                    sSQL = Replace(sSQL, sField, CStr(hstInternalVariable.Item(sField)), , -1, CompareMethod.Text)
                Next
            End If

            dtvResult = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvResult.Table Is Nothing Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvResult
    End Function


    ''' <summary>
    ''' Uploads a local file under a new name to the server directory configured for eDirectoryPath.
    ''' The local folder gets a trailing backslash before sFileName is appended, the bytes are read
    ''' through clsPOD.GetFileContent, and ServerInterface.SaveFile supplies the result. Unlike
    ''' SaveRTFToServer_ioStream, no trailing backslash is added to the server directory.
    ''' </summary>
    Public Shared Function SaveRtfToServer(ByVal eDirectoryPath As eDirectoryType, ByVal sFileName As String, ByVal sLocalFilePath As String, ByVal sNewFileName As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim typFileStructure As cls_FileStructure

        Try

            If Not sLocalFilePath.EndsWith("\") Then
                sLocalFilePath &= "\"
            End If

            typFileStructure = New cls_FileStructure

            With typFileStructure
                .DirectoryFullPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryPath, typConnection)

                ' Checked before the local file is read, so nothing is read when the server folder
                ' is not configured; the clsDocumentTemplate_1 message receives the directory type
                ' name and False is returned.
                If .DirectoryFullPath.Trim = "" Then
                    Call typConnection.chlHandler.Err_Handler("clsDocumentTemplate_1", eDirectoryPath.ToString, MsgBoxStyle.Critical)
                    Return bResult
                End If

                .FileContent = clsPOD.GetFileContent(sLocalFilePath & sFileName, typConnection)
                .Filename = sNewFileName
            End With

            bResult = typConnection.chlHandler.ServerInterface.SaveFile(typFileStructure)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Uploads an in-memory document. ToArray copies the whole stream content regardless of its
    ''' current Position, and the configured directory is checked for blank and given a trailing
    ''' backslash before SaveFile runs. A blank directory shows the clsDocumentTemplate_1 message
    ''' and returns False.
    ''' </summary>
    Public Shared Function SaveRTFToServer_ioStream(ByVal ioStream As MemoryStream, ByVal sFileName As String, ByVal eDirectoryPathType As eDirectoryType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim typFileStructure As cls_FileStructure

        Try
            typFileStructure = New cls_FileStructure

            With typFileStructure
                .DirectoryFullPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryPathType, typConnection)
                .FileContent = ioStream.ToArray
                .Filename = sFileName

                If .DirectoryFullPath.Trim = "" Then
                    Call typConnection.chlHandler.MLMsg_Handler("clsDocumentTemplate_1", MsgBoxStyle.Critical, eDirectoryPathType.ToString)
                    Return bResult
                End If

                If Not .DirectoryFullPath.EndsWith("\") Then
                    .DirectoryFullPath &= "\"
                End If
            End With

            bResult = typConnection.chlHandler.ServerInterface.SaveFile(typFileStructure)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Returns the file named sFilename from the DocumentTemplate directory as a MemoryStream
    ''' positioned at 0. True for bIsFromServer reads the path directly from the file system through
    ''' GetFile, and False asks ServerInterface.GetFile. A blank directory, missing content or an
    ''' exception each yield an empty stream, so the result is never Nothing.
    ''' </summary>
    Public Shared Function LoadRTF(ByVal sFilename As String, ByVal typConnection As clsConnectionVars, ByVal bIsFromServer As Boolean) As MemoryStream
        Dim ioStreamMemoryRTFDoc As New MemoryStream
        Dim sPhysicalDirectory As String = ""
        Dim typFileStructure As cls_FileStructure

        Try
            sPhysicalDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentTemplate, typConnection)

            If sPhysicalDirectory.Trim = "" Then
                Call typConnection.chlHandler.MLMsg_Handler("clsDocumentTemplate_1", MsgBoxStyle.Critical, eDirectoryType.DocumentTemplate.ToString)
                Return ioStreamMemoryRTFDoc
            End If

            If Not sPhysicalDirectory.EndsWith("\") Then
                sPhysicalDirectory &= "\"
            End If

            sPhysicalDirectory &= sFilename

            If bIsFromServer Then
                typFileStructure = GetFile(sPhysicalDirectory, typConnection)
            Else
                typFileStructure = typConnection.chlHandler.ServerInterface.GetFile(sPhysicalDirectory)
            End If

            ' Content is checked rather than the file name because GetFile leaves the structure
            ' unfilled when the path does not exist.
            If typFileStructure.FileContent IsNot Nothing Then
                ioStreamMemoryRTFDoc = New MemoryStream(typFileStructure.FileContent)
            Else
                Call typConnection.chlHandler.MLMsg_Handler("clsDocumentCreate_Save_6", MsgBoxStyle.Exclamation, sFilename)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ioStreamMemoryRTFDoc

    End Function

    ''' <summary>
    ''' Reads a whole file into a cls_FileStructure, with its name and folder split out; an empty
    ''' path or a missing file returns the structure unfilled. The file is opened read-only with
    ''' FileShare.Read, so other readers may open it at the same time.
    ''' </summary>
    Friend Shared Function GetFile(ByVal sFullPathFileName As String, _
                           ByVal typConnection As clsConnectionVars) As cls_FileStructure

        Dim typFileStructure As New cls_FileStructure

        Try
            Dim fs As FileStream
            Dim r As BinaryReader
            Dim bBuffer() As Byte

            If sFullPathFileName = "" Then
                Return typFileStructure
            End If

            If File.Exists(sFullPathFileName) Then

                With typFileStructure
                    fs = New FileStream(sFullPathFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                    r = New BinaryReader(fs)
                    ' ReDim to Length - 1 gives exactly Length bytes, and a 0-byte file gives an
                    ' empty array.
                    ReDim bBuffer(CInt(fs.Length - 1))
                    r.Read(bBuffer, 0, CInt(fs.Length))
                    r.Close()
                    fs.Close()
                    .FileContent = bBuffer
                    .Filename = System.IO.Path.GetFileName(sFullPathFileName)
                    .DirectoryFullPath = System.IO.Path.GetDirectoryName(sFullPathFileName)
                End With

            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFileStructure

    End Function

    ' To get Document Master's RTF from server
    Public Shared Function LoadDocumentMasterRTF(ByVal sDocumentName As String, ByVal typConnection As clsConnectionVars) As MemoryStream

        ' Fetches a file from the DocumentMaster directory through ServerInterface. Unlike
        ' LoadRTF, a missing file (empty name or zero-length content) returns Nothing after a
        ' message, while a blank directory or an exception returns an empty stream, so callers
        ' must handle both.
        Dim ioStreamMemoryRTFDoc As New MemoryStream
        Dim sDirectory As String = ""
        Dim typFileStructure As cls_FileStructure

        Try
            sDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentMaster, typConnection)

            If sDirectory.Trim = "" Then
                Call typConnection.chlHandler.Err_Handler("clsDocumentTemplate_1", eDirectoryType.DocumentMaster.ToString, MsgBoxStyle.Critical)
                Return ioStreamMemoryRTFDoc
            End If

            If Not sDirectory.EndsWith("\") Then
                sDirectory = sDirectory & "\"
            End If

            sDirectory = sDirectory & sDocumentName

            typFileStructure = typConnection.chlHandler.ServerInterface.GetFile(sDirectory)

            ' OrElse keeps FileContent.Length from being read when the file name is already empty.
            If typFileStructure.Filename = "" OrElse typFileStructure.FileContent.Length = 0 Then
                Call typConnection.chlHandler.MLMsg_Handler("clsDocumentCreate_Save_6", MsgBoxStyle.Exclamation, sDocumentName)
                Return Nothing
            End If

            ioStreamMemoryRTFDoc = New MemoryStream(typFileStructure.FileContent)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ioStreamMemoryRTFDoc

    End Function

    ''' <summary>
    ''' Downloads a file from the configured directory into the user's temp folder under the same
    ''' name, then opens it with the program associated with its extension. Returns True only when
    ''' the written file exists and Process.Start was called. A blank directory, an empty file name
    ''' from the server, or an exception returns False.
    ''' </summary>
    Public Shared Function OpenDocumentTemplateInLocalDisk_NonRTF(ByVal eDirectoryPath As eDirectoryType, _
                                                                  ByVal sDocumentName As String, _
                                                                  ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Dim fs As FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try
            Dim sDirectory As String = ""
            Dim sFullPathName As String = ""

            sDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryPath, typConnection)

            If sDirectory.Trim = "" Then
                Call typConnection.chlHandler.Err_Handler("clsDocumentTemplate_1", eDirectoryPath.ToString, MsgBoxStyle.Critical)
                Return False
            End If

            If Not sDirectory.EndsWith("\") Then
                sDirectory = sDirectory & "\"
            End If

            sDirectory = sDirectory & sDocumentName

            Dim typFileStructure As cls_FileStructure = typConnection.chlHandler.ServerInterface.GetFile(sDirectory)

            ' A zero-length Filename from the server is treated as not found, and nothing is
            ' written.
            If typFileStructure.Filename.Length > 0 Then

                ' The temp folder comes from the TEMP environment variable and gets a trailing
                ' backslash before the document name.
                sFullPathName = System.Environment.GetEnvironmentVariable("temp")

                If Not sFullPathName.EndsWith("\") Then
                    sFullPathName &= "\"
                End If

                sFullPathName &= sDocumentName

                ' FileMode.Create replaces any earlier download of the same name.
                fs = New FileStream(sFullPathName, FileMode.Create)
                w = New BinaryWriter(fs)
                w.Write(typFileStructure.FileContent)
                w.Close()
                fs.Close()

                If IO.File.Exists(sFullPathName) Then
                    ' The path is wrapped in quotes so that names containing spaces reach the
                    ' shell as one argument.
                    Call System.Diagnostics.Process.Start("""" & sFullPathName & """")
                    bResult = True
                End If

            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Closes whichever stream was opened when writing fails partway.
            If Not fs Is Nothing Then
                fs.Close()
            End If

            If Not w Is Nothing Then
                w.Close()
            End If
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Returns the first TelephoneNo for the reference whose telephone type is active, has
    ''' flagfield1 = 1 and whose telephone row has referenceType 6. A query error or no matching row
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function GetDefaultFaxNo(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sFaxNo As String = ""

        Try
            Dim sSQL As String = ""
            ' TOP 1 with ORDER BY isdefault DESC picks a default number when one exists; otherwise
            ' it takes whichever matching number comes first.
            sSQL = "select top 1 t.TelephoneNo from telephone t"
            sSQL = sSQL & " inner join param as Type on (t.telephoneTypeid = type.id and TYPE.ACTIVE = 1 and flagfield1 = " & 1 & " AND T.referenceType = " & 6 & ")"
            sSQL = sSQL & " WHERE t.ReferenceID = " & lDebtorID
            sSQL = sSQL & " order by isdefault desc"

            With typConnection.dbcConnector
                Dim dtsResult As DataSet = .GetDataSet(sSQL)
                ' DatasetIsEmpty's True case (no matching number) has no branch, so the empty
                ' default stays.
                Select Case .DatasetIsEmpty(dtsResult)
                    Case TrueFalseErrorType.Error
                        sFaxNo = ""
                    Case TrueFalseErrorType.False
                        sFaxNo = dtsResult.Tables(0).Rows(0).Item("TelephoneNo").ToString
                End Select
            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sFaxNo
    End Function

    ''' <summary>
    ''' Same query as GetDefaultFaxNo except that it matches telephone types with flagfield1 = 0, so
    ''' the two methods split numbers by that flag.
    ''' </summary>
    Public Shared Function GetDefaultTelephoneNo(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sTelephoneNo As String = ""

        Try
            Dim sSQL As String = ""
            sSQL = "select top 1 t.TelephoneNo from telephone t"
            sSQL = sSQL & " inner join param as Type on (t.telephoneTypeid = type.id and TYPE.ACTIVE = 1 and flagfield1 = " & 0 & " AND T.referenceType = " & 6 & ")"
            sSQL = sSQL & " WHERE t.ReferenceID = " & lDebtorID
            sSQL = sSQL & " order by isdefault desc"

            With typConnection.dbcConnector
                Dim dtsResult As DataSet = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsResult)
                    Case TrueFalseErrorType.Error
                        sTelephoneNo = ""
                    Case TrueFalseErrorType.False
                        sTelephoneNo = dtsResult.Tables(0).Rows(0).Item("TelephoneNo").ToString
                End Select
            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sTelephoneNo
    End Function
    '''<summary>
    ''' Gets the full name of the user
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetUserFullName(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As String

        Dim typSystemNotes As New cls_SystemNotes
        Dim sFullName As String = ""
        Try
            Dim dtsResults As DataSet
            Dim sSQL As String = ""

            ' The search value goes to GetSQL_User_Fullname as the ID, and only the first column
            ' of the first row is read as the name.
            sSQL = GetSQL_User_Fullname(sSearchClause, typConnection)
            dtsResults = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' A DBNull name makes CStr throw; the Catch reports it and the empty string is
                    ' returned.
                    sFullName = CStr(dtsResults.Tables(0).Rows(0).Item(0))

                Case TrueFalseErrorType.True
                    sFullName = ""

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sFullName
    End Function
    '''<summary>
    ''' Used in the GetUserFullName function.
    ''' </summary>
    ''' <param name="UserID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_User_Fullname(ByVal UserID As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = String.Empty

        Try

            ' String.Concat places UserID directly after WHERE ID = with no quoting, so the value
            ' must be numeric text such as 42.
            sSQL = String.Concat("SELECT Name FROM [USER] WHERE ID =", UserID)


        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
End Class
