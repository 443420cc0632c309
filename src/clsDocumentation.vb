' Reads, writes and builds SQL for rows of the Documentation table, and loads or saves their RTF
' bodies through the server file interface; it also assembles email templates from parameter
' records and mail-merged RTF files. Documentation rows travel as cls_Documentation objects: the
' GetSQL_ builders turn one into statement text, the Insert and Update wrappers run that text
' through dbcConnector, and GetDocumentation runs the SELECT builder and hands the DataSet to
' Populate_Documentation. Each method catches its own exceptions and reports them through
' chlHandler.Err_Handler, returning a default value instead of throwing. A builder that fails
' returns an EXEC LogCriticalError string, which the Insert and Update wrappers spot by its prefix
' and run in place of the data statement. The email side first resolves an EnumEmailAndExportType
' to a parameter ID, then uses that ID to find the template record, its RTF file and the merge
' data.
Imports AdvancedTextBox
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.IO
Imports icsSync
Imports System.Windows.Forms

''' <summary>
''' Apart from GetDetails, every member is Shared; GetDetails is an instance method so that an
''' object of this class can serve as the iGetDetails lookup provider for Documentation records.
''' </summary>
Public Class clsDocumentation
#Region "Documentation Functions"

    Implements iGetDetails

    ''' <summary>
    ''' Maps one row of the first table onto a new cls_Documentation. The row is chosen by lRow,
    ''' which defaults to the first row. Columns are read by name, so they must match the names
    ''' selected by GetSQL_Documentation. A DBNull in any non-date column makes its conversion
    ''' throw; the catch logs it and returns the object with only the earlier fields filled.
    ''' </summary>
    Public Shared Function Populate_Documentation(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_Documentation
        Dim typDocumentation As New cls_Documentation
        Try
            ' The three-way result separates an empty result (True) from a connector failure
            ' (Error). Only False, meaning rows exist, leads to reading a row; True returns the
            ' untouched object with ID 0.
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult <> TrueFalseErrorType.Error Then
                If eResult = TrueFalseErrorType.False Then

                    With dtsDataset.Tables(0).Rows(lRow)
                        typDocumentation.ID = CLng(.Item("ID"))
                        typDocumentation.DocumentationNo = .Item("DocumentationNo").ToString
                        typDocumentation.DocumentationType = CInt(.Item("DocumentationType"))
                        typDocumentation.InternalUse = CType(CInt(.Item("InternalUse")), YesNoType)
                        typDocumentation.Name = .Item("Name").ToString
                        typDocumentation.Notes = .Item("Notes").ToString
                        typDocumentation.Documentation = .Item("Documentation").ToString
                        typDocumentation.ModuleID = CLng(.Item("ModuleID"))
                        typDocumentation.VersionStart = CDbl(.Item("VersionStart"))
                        typDocumentation.VersionEnd = CDbl(.Item("VersionEnd"))
                        typDocumentation.Status = CInt(.Item("Status"))
                        typDocumentation.EnteredByID = CLng(.Item("EnteredByID"))
                        ' Only the two date columns tolerate DBNull. A null leaves the field at
                        ' the Date default of 1 January 0001 midnight.
                        If Not IsDBNull(.Item("EnteredDate")) Then typDocumentation.EnteredDate = CDate(.Item("EnteredDate"))
                        typDocumentation.LastUpdatedID = CLng(.Item("LastUpdatedID"))
                        If Not IsDBNull(.Item("LastUpdatedDate")) Then typDocumentation.LastUpdatedDate = CDate(.Item("LastUpdatedDate"))
                    End With
                End If
            Else
                ' No .NET exception was thrown on this path, so the connector's own stored
                ' exception is what gets reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDocumentation
    End Function
    ''' <summary>
    ''' Returns True only when ExecSQL reports success for the generated UPDATE. The function name
    ''' starts as False, so every early exit and every caught exception yields False.
    ''' </summary>
    Public Shared Function UpdateDocumentation(typDocumentation As cls_Documentation, typConnection As clsConnectionVars) As Boolean
        UpdateDocumentation = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_Documentation(typDocumentation, typConnection)
            ' A builder that caught an exception returns a LogCriticalError call instead of SQL.
            ' That call is executed so the failure is recorded in the database, and the function
            ' leaves with False without calling Err_Handler again, since the builder already did.
            If sSQL.StartsWith("EXEC LogCriticalError") Then
                typConnection.dbcConnector.ExecSQL(sSQL)
                Exit Function
            End If
            UpdateDocumentation = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdateDocumentation Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as UpdateDocumentation, but on success it copies the connector's
    ''' Identity into typDocumentation.ID. The caller's object can then be passed straight to
    ''' UpdateDocumentation or GetSQL_Delete_Documentation.
    ''' </summary>
    Public Shared Function InsertDocumentation(typDocumentation As cls_Documentation, typConnection As clsConnectionVars) As Boolean
        InsertDocumentation = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_Documentation(typDocumentation, typConnection)
            If sSQL.StartsWith("EXEC LogCriticalError") Then
                typConnection.dbcConnector.ExecSQL(sSQL)
                Exit Function
            End If
            InsertDocumentation = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertDocumentation Then
                ' Identity is read immediately after the INSERT, before anything else runs on this
                ' connector. The object's DocumentationNo keeps its old value, because the number
                ' is generated inside the SQL batch; reload with GetDocumentation to see it.
                typDocumentation.ID = typConnection.dbcConnector.Identity
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetSQL_Insert_Documentation(typDocumentation As cls_Documentation, typConnection As clsConnectionVars) As String
        GetSQL_Insert_Documentation = ""
        Try
            With typDocumentation
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " DECLARE @DocumentationNo AS nvarchar(20) "
                ' The generated text is wrapped in parentheses, so it yields a single value for
                ' the SET within the same batch as the INSERT.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " SET @DocumentationNo = (" & clsCommonFunctions.GenerateNumber("DOCUMENTATION", typConnection, "", "", False, "", 0, False) & ")"
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " INSERT INTO [Documentation] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ( "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & "  [DocumentationNo] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [DocumentationType] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [InternalUse] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Name] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Notes] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Documentation] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [ModuleID] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [VersionStart] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [VersionEnd] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Status] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [EnteredByID] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [EnteredDate] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [LastUpdatedID] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [LastUpdatedDate] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ) "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " VALUES "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ( "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " @DocumentationNo "
                ' Numeric fields are concatenated directly. String fields go through Str2SQL and
                ' dates through Date2SQL, so those helpers decide quoting and format.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .DocumentationType
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .InternalUse
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Str2SQL(.Documentation)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .ModuleID
                ' The doubles use the invariant culture, so the decimal separator is always a
                ' point. For example, 2.5 is written as 2.5, while a comma culture would write
                ' 2,5, which SQL would read as two values and break the column count.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .VersionStart.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .VersionEnd.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .Status
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .EnteredByID
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .LastUpdatedID
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdatedDate)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ) "
            End With
        Catch ex As Exception
            ' The fallback text names the failing method in quotes. Callers recognise it by its
            ' EXEC LogCriticalError prefix, so that prefix must stay identical in all builders and
            ' wrappers.
            GetSQL_Insert_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every column, including DocumentationNo and the Entered fields, with the object's
    ''' current values, so the object should come fully loaded rather than partly built. For
    ''' example, ID 42 ends the statement with WHERE [ID] = 42, and an ID matching no row updates
    ''' nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_Documentation(typDocumentation As cls_Documentation, typConnection As clsConnectionVars) As String
        GetSQL_Update_Documentation = ""
        Try
            With typDocumentation
                GetSQL_Update_Documentation = " UPDATE [Documentation] "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " SET "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & "  [DocumentationNo] = " & typConnection.dbcConnector.Str2SQL(.DocumentationNo)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [DocumentationType] = " & .DocumentationType
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [InternalUse] = " & .InternalUse
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Documentation] = " & typConnection.dbcConnector.Str2SQL(.Documentation)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [ModuleID] = " & .ModuleID
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [VersionStart] = " & .VersionStart.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [VersionEnd] = " & .VersionEnd.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Status] = " & .Status
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [EnteredByID] = " & .EnteredByID
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [LastUpdatedID] = " & .LastUpdatedID
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [LastUpdatedDate] = " & typConnection.dbcConnector.Date2SQL(.LastUpdatedDate)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " WHERE "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " [ID] "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " = "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & .ID
            End With
        Catch ex As Exception
            GetSQL_Update_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Only builds the DELETE text keyed on ID; nothing in this method executes it, so the caller
    ''' must run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Documentation(typDocumentation As cls_Documentation, typConnection As clsConnectionVars) As String
        GetSQL_Delete_Documentation = ""
        Try
            GetSQL_Delete_Documentation = " DELETE [Documentation] "
            GetSQL_Delete_Documentation = GetSQL_Delete_Documentation & " WHERE "
            GetSQL_Delete_Documentation = GetSQL_Delete_Documentation & " [ID] = " & typDocumentation.ID
        Catch ex As Exception
            GetSQL_Delete_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
    ''' space and keyword, for example " WHERE [ID] = 5" or an ORDER BY. The empty default selects
    ''' every row.
    ''' </summary>
    Public Shared Function GetSQL_Documentation(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_Documentation = ""
        Try
            GetSQL_Documentation = " SELECT "
            GetSQL_Documentation = GetSQL_Documentation & "  [ID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [DocumentationNo] "
            GetSQL_Documentation = GetSQL_Documentation & ", [DocumentationType] "
            GetSQL_Documentation = GetSQL_Documentation & ", [InternalUse] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Name] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Notes] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Documentation] "
            GetSQL_Documentation = GetSQL_Documentation & ", [ModuleID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [VersionStart] "
            GetSQL_Documentation = GetSQL_Documentation & ", [VersionEnd] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Status] "
            GetSQL_Documentation = GetSQL_Documentation & ", [EnteredByID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [EnteredDate] "
            GetSQL_Documentation = GetSQL_Documentation & ", [LastUpdatedID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [LastUpdatedDate] "
            GetSQL_Documentation = GetSQL_Documentation & " FROM [Documentation] "
            GetSQL_Documentation = GetSQL_Documentation & sCondition
        Catch ex As Exception
            GetSQL_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the " WHERE [ID] = n" clause and defers to the String overload. With ID 5 the final
    ''' query ends FROM [Documentation]  WHERE [ID] = 5; a missing ID yields a blank
    ''' cls_Documentation with ID 0.
    ''' </summary>
    Public Shared Function GetDocumentation(lDocumentationID As Long, typConnection As clsConnectionVars) As cls_Documentation
        GetDocumentation = New cls_Documentation
        Try
            GetDocumentation = GetDocumentation(" WHERE [ID] = " & lDocumentationID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs the SELECT through GetDataSet and maps only the first row. A clause that matches
    ''' several rows therefore returns whichever row the database lists first, unless the clause
    ''' orders them.
    ''' </summary>
    Public Shared Function GetDocumentation(sSearchClause As String, typConnection As clsConnectionVars) As cls_Documentation
        GetDocumentation = New cls_Documentation
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Documentation(typConnection, sSearchClause)
            GetDocumentation = Populate_Documentation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Implements iGetDetails by passing the shared GetDetail routine the table Documentation, with
    ''' DocumentationNo as the code column and Name as the description column. lID, sCode and
    ''' sDescription are passed ByRef through to it, and the result is False if that call throws.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "Documentation", "DocumentationNo", "Name", False, "", chlHandler, "")
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns an empty stream when the server gives no content or anything throws. Callers can
    ''' always load the result, but must treat an empty stream as a missing document.
    ''' </summary>
    Public Shared Function LoadRTF(sPath As String, typConnection As clsConnectionVars) As MemoryStream
        LoadRTF = New MemoryStream
        Try
            ' format the path with the preferences
            sPath = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", ManageParameters.SearchParam_SortByTypes.Code, "DOCUMENTATION_LOCATION").TextField1 & sPath

            ' get the file from the server
            Dim typFile As SystemPublicInterface.cls_FileStructure
            ' The preference prefix is joined to sPath without a separator, so
            ' DOCUMENTATION_LOCATION must end with one; for example, docs\ plus 12.rtf gives
            ' docs\12.rtf.
            typFile = typConnection.chlHandler.ServerInterface.GetFile(sPath)
            If typFile.FileContent IsNot Nothing Then
                ' A MemoryStream built over the byte array starts at position 0 and cannot grow,
                ' which is all that loading it needs.
                LoadRTF = New MemoryStream(typFile.FileContent)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ' Save Current RichEdit to server using stream
    Public Shared Function SaveRTFToServer_ioStream(sFileName As String, sServerFullPath As String, _
                                     recRichEdit As DevExpress.XtraRichEdit.RichEditControl, _
                                     typConnection As clsConnectionVars) As Boolean
        ' sServerFullPath is not a path but the code of a SYS_PREFERENCES parameter whose
        ' TextField1 holds the target directory; sFileName is stored separately in the structure.
        ' The result is whatever SaveFile reports, or False if the lookup or the save throws.
        SaveRTFToServer_ioStream = False
        Try
            ' declarations
            Dim ioStream As New MemoryStream
            Dim fileStructure As New SystemPublicInterface.cls_FileStructure

            ' Convert richedit to stream
            recRichEdit.SaveDocument(ioStream, DevExpress.XtraRichEdit.DocumentFormat.Rtf)

            ' load the structure to push to the server
            fileStructure.DirectoryFullPath = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", ManageParameters.SearchParam_SortByTypes.Code, sServerFullPath).TextField1
            ' ToArray copies the whole written buffer whatever the stream's current position, so
            ' no rewind is needed after SaveDocument.
            fileStructure.FileContent = ioStream.ToArray()
            fileStructure.Filename = sFileName

            ' Save to server
            SaveRTFToServer_ioStream = (typConnection.chlHandler.ServerInterface.SaveFile(fileStructure))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class

#Region "Documentation MetaData"
''' <summary>
''' Plain field bag mirroring one Documentation row; ID 0 marks an object that was never loaded or
''' inserted. InternalUse defaults to 1 as a YesNoType value, and the two dates stay at the Date
''' default unless a row supplies them.
''' </summary>
Public Class cls_Documentation
    Public ID As Long
    Public DocumentationNo As String = ""
    Public DocumentationType As Integer
    Public InternalUse As DBConnector.YesNoType = 1
    Public Name As String = ""
    Public Notes As String = ""
    Public Documentation As String = ""
    Public ModuleID As Long
    Public VersionStart As Double
    Public VersionEnd As Double
    Public Status As Integer
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public LastUpdatedID As Long
    Public LastUpdatedDate As Date
End Class
#End Region


''' <summary>
''' Shared helpers that turn an EnumEmailAndExportType into email settings and a merged document.
''' The IDisposable part only tracks its own flag.
''' </summary>
Public Class clsEmailTemplate : Implements IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Resolves eType to a parameter ID through clsEmailAndExportTypeVar, then loads that
    ''' EMAIL_TEMPLATE parameter and copies its fields into a cls_EmailTemplate. Val turns a
    ''' non-numeric result into 0, and any ID below 1 returns the blank template, so callers should
    ''' check its fields before use.
    ''' </summary>
    Public Shared Function GetTemplate(eType As EnumEmailAndExportType, typConnection As clsConnectionVars) As cls_EmailTemplate
        GetTemplate = New cls_EmailTemplate
        Try
            Dim typParam As ManageParameters.cls_Param
            typParam = typConnection.prmParameters.GetParamClass("EMAIL_TEMPLATE", ManageParameters.SearchParam_SortByTypes.ID, Val(clsEmailAndExportTypeVar.GetValue(eType, typConnection, ManageParameters.ReturnTypes.ID)))
            If typParam.ID < 1 Then Exit Function

            With GetTemplate
                .Body = typParam.TextField5
                .Name = typParam.Code
                ' Parameter fields map by position: Code is the name, Description the sender,
                ' TextField3 the subject, TextField5 the body and NumField2 the receiver email
                ' type. For FlagField1, only the value 1 turns on the save-as dialog.
                .ReceiverEmailTypeID = CLng(typParam.NumField2)
                .Sender = typParam.Description
                .ReplyTo = ""
                If Not IsDBNull(typParam.TextField(5)) Then .ReplyTo = typParam.TextField(5)
                .ShowSaveAsDialog = (typParam.FlagField1 = 1)
                .Subject = typParam.TextField3
                .TemplateType = eType
                ' Export file settings come from a separate lookup on the same eType.
                .ExportFileInfo = clsExportFileInfo.GetExportFileInfo(eType, typConnection)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Reads the file through clsFile.GetLocalFile and wraps its bytes. An absent file or any error
    ''' yields an empty stream rather than Nothing.
    ''' </summary>
    Public Shared Function GetEmailTemplateFile(sFilePathAndName As String, typConnection As clsConnectionVars) As MemoryStream
        GetEmailTemplateFile = New MemoryStream
        Try
            ' get the file content
            Dim typServerFile As SystemPublicInterface.cls_FileStructure
            typServerFile = clsFile.GetLocalFile(sFilePathAndName, typConnection)
            If Not IsNothing(typServerFile.FileContent) Then
                GetEmailTemplateFile = New MemoryStream(typServerFile.FileContent)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Produces the template record for eTemplateType, with its RTF file merged against data for
    ''' lReferenceID and stored as RTF, HTML and plain text. The steps run in a fixed order:
    ''' template directory, template-for ID, template record, merge data, then the RTF file named
    ''' after the record's ID. Each step depends on the one before, and a failed check logs and
    ''' exits.
    ''' </summary>
    Public Shared Function GetEmailTemplate(eTemplateType As EnumEmailAndExportType, lReferenceID As Long, typConnection As clsConnectionVars, _
                                            Optional bForPrintPreview As Boolean = False, Optional lUserID As Long = 0) As cls_EmailDocumentTemplate
        GetEmailTemplate = New cls_EmailDocumentTemplate
        Try
            Dim sDirectory As String = ""
            Dim lTemplateForID As Long
            Dim sClause As String = ""
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim dtvMailMerge As DataView

            ' create the editor
            Using mergeBox As New DevExpress.XtraRichEdit.RichEditControl
                sDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.EmailTemplate, typConnection)
                Call System.GC.Collect()
                Call System.GC.Collect()
                If sDirectory = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Directory config for [" & eDirectoryType.EmailTemplate.ToString & "] has not been set.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                ' Val yields 0 for an empty or non-numeric lookup result, which the next check
                ' rejects.
                lTemplateForID = Val(clsEmailAndExportTypeVar.GetValue(eTemplateType, typConnection, ManageParameters.ReturnTypes.ID))
                If lTemplateForID < 1 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "EnumEmailAndExportType [" & eTemplateType.ToString & "] cannot be found.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                ' For example, type ID 3 with lUserID 7 gives WHERE EmailTemplate.Active = 1 AND
                ' TemplateForID = 3 AND (TemplateUserID = 0 OR TemplateUserID = 7) ORDER BY
                ' TemplateUserID DESC. With lUserID 0 no user filter or ordering is added at all.
                sClause = " WHERE EmailTemplate.Active = " & 1
                sClause = sClause & " AND TemplateForID = " & lTemplateForID
                If lUserID > 0 Then
                    sClause = sClause & " AND (TemplateUserID = 0 OR TemplateUserID = " & lUserID & ")"
                    sClause = sClause & " ORDER BY TemplateUserID DESC "        ' PREFER USER TEMPLATE OVER GENERAL TEMPLATE
                End If

                typEmailTemplate = clsEmailDocumentTemplate.GetEmailTemplate(sClause, typConnection)
                Call System.GC.Collect()
                Call System.GC.Collect()
                ' For print preview a missing template is tolerated and the method carries on with
                ' ID 0, so the file looked up becomes 0.RTF in the template directory.
                If typEmailTemplate.ID < 1 And bForPrintPreview = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_1", eTemplateType.ToString)), MsgBoxStyle.Critical)
                    Exit Function
                End If

                Dim sFullPath As String
                ' The directory is joined without a separator, so it must end with one; for
                ' example, templates\ and template 12 give templates\12.RTF.
                sFullPath = sDirectory & typEmailTemplate.ID & ".RTF"

                ' get mailmerge data
                dtvMailMerge = clsMailMerge.GetMailMergeData(eTemplateType, lReferenceID, typConnection, 0)
                Call System.GC.Collect()
                Call System.GC.Collect()

                ' The editor is never placed on a form, so it gets its own BindingContext before
                ' the DataView is attached as the mail-merge source.
                mergeBox.BindingContext = New BindingContext
                mergeBox.Options.Fields.UseCurrentCultureDateTimeFormat = True
                ' A Nothing result from GetMailMergeData leaves no data source, so the template's
                ' merge fields have no values to take.
                If Not IsNothing(dtvMailMerge) Then mergeBox.Options.MailMerge.DataSource = dtvMailMerge

                ' use stream to load rtf
                Dim fsEmailTemplate As System.IO.MemoryStream
                fsEmailTemplate = GetEmailTemplateFile(sFullPath, typConnection)

                ' load and merge with data
                mergeBox.LoadDocument(fsEmailTemplate, DevExpress.XtraRichEdit.DocumentFormat.Rtf)
                ' Turning on ViewMergedData after loading makes RtfText, HtmlText and Text return
                ' the document with merge fields showing data-source values.
                mergeBox.Options.MailMerge.ViewMergedData = True

                ' check for template
                If Not IsNothing(mergeBox.Text) Then
                    ' The three renderings of the same merged document are stored together, so the
                    ' caller can choose RTF, HTML or plain text.
                    typEmailTemplate._TemplateContent_RTF.Insert(0, mergeBox.RtfText)       ' rtf
                    typEmailTemplate._TemplateContent_HTML.Insert(0, mergeBox.HtmlText)     ' html
                    typEmailTemplate._TemplateContent_TXT.Insert(0, mergeBox.Text)          ' plain
                End If

                ' release unmanaged components
                mergeBox.BindingContext = Nothing
                ' Together with clearing BindingContext just before, this detaches the DataView
                ' from the editor before the Using block disposes it.
                mergeBox.Options.MailMerge.DataSource = Nothing
                dtvMailMerge = Nothing
                ' The result is assigned only here, after the merge; every earlier Exit Function
                ' returns the blank object created at the start.
                GetEmailTemplate = typEmailTemplate

                If fsEmailTemplate IsNot Nothing Then
                    fsEmailTemplate.Close()
                End If
                fsEmailTemplate = Nothing
            End Using
            Call System.GC.Collect()
            Call System.GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns True at once when none of UseSender, UseSenderCC and UseSenderBCC is set. Otherwise
    ''' a zero lReferenceID gives False and any other ID gives True; typEmailTemplate is left
    ''' unchanged on every path.
    ''' </summary>
    Public Shared Function EmailTemplate_OverrideSenderEmailAddresses(ByRef typEmailTemplate As cls_EmailDocumentTemplate, _
                ByVal lReferenceID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            With typEmailTemplate
                If .UseSender = 0 And .UseSenderCC = 0 And .UseSenderBCC = 0 Then Return True
            End With
            If lReferenceID = 0 Then Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Accepts a template only when it has an ID of at least 1 and a non-blank sender, reporting
    ''' the first failing rule as a multilingual message. A Nothing Sender throws on Trim, which the
    ''' catch logs, and the result stays False.
    ''' </summary>
    Public Shared Function ValidateEmailTemplate(typEmailTemplate As cls_EmailDocumentTemplate, typConnection As clsConnectionVars) As Boolean
        ValidateEmailTemplate = False
        Try
            If typEmailTemplate.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_19")), MsgBoxStyle.Critical)
                Exit Function
            End If
            If typEmailTemplate.Sender.Trim = "" Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_2", EnumEmailAndExportType.Invoice.ToString)), MsgBoxStyle.Critical)
                Exit Function
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' IDisposeable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeat calls harmless. Nothing is released in either branch, so only
        ' the flag changes.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' SuppressFinalize tells the runtime not to finalize an object whose cleanup has already
        ' run through Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub


End Class
