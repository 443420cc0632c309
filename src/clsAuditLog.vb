' Reads, writes and reports on rows of the AuditLog table, using a cls_AuditLog as the row holder
' and a clsConnectionVars that supplies the database connector, the error handler, the current
' user and the current language. The GetSQL_ functions build SQL as literal text, the Insert,
' Update and Get functions run it, and Populate_AuditLog turns a DataSet row back into a
' cls_AuditLog. AuditLog and GetComparisonResult first read the AUDIT_LOG ALLOW_INSERT default
' value and return early when it equals the No value, so that one setting switches off both
' logging and diff building. GetComparisonResult walks two object graphs by reflection to build a
' text diff for an audit description, and Print spreads one entry's description over as many
' preview pages as it needs. Every method catches its own exceptions and reports them through
' chlHandler.Err_Handler instead of throwing; the SQL builders then return an EXEC
' LogCriticalError statement naming the method in place of their normal text.
Imports System.Drawing
Imports System.Text

''' <summary>
''' Every member is Shared, so callers use the class without an instance and it keeps no state
''' between calls; all context arrives through the clsConnectionVars argument.
''' </summary>
Public Class clsAuditLog
    ' ''' <summary>
    ' ''' The class has all the functions related to the cls_AuditLog objects
    ' ''' </summary>
    ' ''' <remarks></remarks>


#Region "Populate Functions"
    ''' <summary>
    ''' Copies one DataRow into a new cls_AuditLog. lRow picks the row and defaults to the first
    ''' one. When the set is empty or an error occurs, the caller gets a freshly constructed object
    ''' with its default field values, so callers cannot tell "not found" from "failed" by the
    ''' return value alone.
    ''' </summary>
    Public Shared Function Populate_AuditLog(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_AuditLog
        Dim typAuditLog As New cls_AuditLog
        Try
            ' DatasetIsEmpty answers with a three-state value, not a Boolean, so the connector's
            ' own failure is handled separately from an empty result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    ' Get out - no records
                Case DBConnector.TrueFalseErrorType.False
                    ' An lRow beyond the row count throws here, and the outer Catch reports it;
                    ' the object returned is then still the default one.
                    Dim MyDR As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    typAuditLog.ID = CLng(MyDR("ID"))
                    typAuditLog.UserID = CLng(MyDR("UserID"))
                    ' AuditTime Date
                    If Not IsDBNull(MyDR("AuditTime")) Then
                        typAuditLog.AuditTime = CDate(MyDR("AuditTime"))
                    End If
                    typAuditLog.SourceEnum = CType(MyDR("SourceEnum"), EnumAuditLog_SourceName)
                    typAuditLog.ActionEnum = CType(MyDR("ActionEnum"), EnumAuditLog_Action)
                    ' The text columns go through ToString, so a NULL becomes an empty string
                    ' rather than an exception.
                    typAuditLog.SourceIPAddress = CStr(MyDR("SourceIPAddress").ToString)
                    typAuditLog.SourcePCName = CStr(MyDR("SourcePCName").ToString)
                    typAuditLog.ReferenceCode = CStr(MyDR("ReferenceCode").ToString)
                    typAuditLog.Description = CStr(MyDR("Description").ToString)
                    typAuditLog.LangID = CLng(MyDR("LangID"))
                    ' The standard message ID is optional in the table; a NULL leaves the field at
                    ' its default.
                    If Not IsDBNull(MyDR("AuditLogStandardMessageID")) Then
                        typAuditLog.AuditLogStandardMessageID = CLng(MyDR("AuditLogStandardMessageID"))
                    End If
                    typAuditLog.VersionNumber = CStr(MyDR("VersionNumber").ToString)
                    MyDR = Nothing
                ' The connector reported a failure while checking the set, so its stored exception
                ' is passed on under this method's name.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        ' The object is returned on every path, including the empty, error and exception cases.
        Return typAuditLog
    End Function

#End Region

#Region "DB Storage Routines"

    ' ''' <summary>
    ' ''' Update AuditLog record
    ' ''' </summary>
    ' ''' <param name="typAuditLog">clsStructures.cls_AuditLog structure containing data to update</param>
    ' ''' <returns>True = success, False = failure</returns>
    ' ''' <remarks></remarks>
    Public Shared Function UpdateAuditLog(ByVal typAuditLog As cls_AuditLog, ByVal typConnection As clsConnectionVars) As Boolean
        ' Update runs only the SQL from GetSQL_Update_AuditLog, which keys on typAuditLog.ID. If
        ' ExecSQL returns False, the connector's last exception is reported and False is returned.
        Dim bReturn As Boolean = False

        Try

            ' Get Update SQL
            Dim sSQL As String = ""
            ' If building the SQL failed, sSQL holds the LogCriticalError statement and that is
            ' what gets executed.
            sSQL = GetSQL_Update_AuditLog(typAuditLog, typConnection)

            ' Run SQL
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bReturn
    End Function


    ' ''' <summary>
    ' ''' Insert AuditLog record
    ' ''' </summary>
    ' ''' <param name="typAuditLog">clsStructures.cls_AuditLog structure containing data to insert</param>
    ' ''' <returns>True = success, False = failure</returns>
    ' ''' <remarks></remarks>
    Public Shared Function InsertAuditLog(ByVal typAuditLog As cls_AuditLog, ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bWithinTransaction As Boolean = False, Optional ByVal bUseTypUserAndTime As Boolean = False) As Boolean
        ' Insert builds the statement through GetSQL_Insert_AuditLog and passes bUseTypUserAndTime
        ' through unchanged. bWithinTransaction only chooses which connector call runs it. A False
        ' result from either call is reported using the connector's stored exception.
        Dim bReturn As Boolean = False
        Try

            ' Get Insert SQL
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_AuditLog(typAuditLog, typConnection, bUseTypUserAndTime)

            ' Run SQL
            If bWithinTransaction Then
                ' ExecTransaction is used when the caller has an open transaction, so the audit
                ' row commits or rolls back together with the work it describes.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bReturn
    End Function

    ' ''' <summary>
    ' ''' Generate INSERT SQL for clsStructures.cls_AuditLog structure
    ' ''' </summary>
    ' ''' <param name="typAuditLog">clsStructures.cls_AuditLog structure containing data to insert</param>
    ' ''' <returns>SQL to insert record</returns>
    ' ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_AuditLog(ByVal typAuditLog As cls_AuditLog, ByVal typConnection As clsConnectionVars, Optional ByVal bUseTypUserAndTime As Boolean = False) As String
        ' Builds an INSERT for one AuditLog row; the column list and the VALUES list must stay in
        ' the same order, with eleven entries each.
        Dim sSQL As String = ""
        Try
            With typAuditLog
                ' When the record's own user and time are not wanted, .UserID is set to the
                ' logged-in user before the SQL is built, so the object then agrees with what was
                ' written.
                If Not bUseTypUserAndTime Then
                    .UserID = typConnection.chlHandler.UserID
                End If

                sSQL = " INSERT INTO [AuditLog] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [UserID] "
                sSQL = sSQL & ", [AuditTime] "
                sSQL = sSQL & ", [SourceEnum] "
                sSQL = sSQL & ", [ActionEnum] "
                sSQL = sSQL & ", [SourceIPAddress] "
                sSQL = sSQL & ", [SourcePCName] "
                sSQL = sSQL & ", [ReferenceCode] "
                sSQL = sSQL & ", [LangID] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [AuditLogStandardMessageID] "
                sSQL = sSQL & ", [VersionNumber] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' The default path writes the handler's current user and the server clock
                ' (getdate()). The other path writes the record's UserID and AuditTime, for
                ' example when copying or backdating an entry.
                If Not bUseTypUserAndTime Then
                    sSQL = sSQL & "  " & typConnection.chlHandler.UserID
                    sSQL = sSQL & ", getdate() "
                Else
                    sSQL = sSQL & "  " & .UserID
                    ' Date2SQL renders the date as a SQL literal; Str2SQL does the same for the
                    ' text columns below.
                    sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.AuditTime)
                End If
                ' CStr on an enum gives its underlying number, so SourceEnum and ActionEnum are
                ' stored as integers, not as their names.
                sSQL = sSQL & ", " & CStr(.SourceEnum)
                sSQL = sSQL & ", " & CStr(.ActionEnum)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SourceIPAddress)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SourcePCName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReferenceCode)
                ' LangID always comes from the current language setting; any LangID already on the
                ' record is not used by this statement.
                sSQL = sSQL & ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' The message ID is written as a bare number, so 0 is stored when no standard
                ' message applies.
                sSQL = sSQL & ", " & .AuditLogStandardMessageID
                ' VersionNumber is taken from the running application's version, not from
                ' .VersionNumber on the record.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler._sApplicationVersion)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' The fallback statement still runs as valid SQL through the same Exec call, so a
            ' failed build is recorded by the LogCriticalError procedure instead of silently
            ' inserting nothing.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' A variant of the insert for use inside a larger statement. User and time always come from
    ''' the handler and getdate(). ReferenceCode and Description are appended as they stand, without
    ''' Str2SQL, so the caller must pass them already in SQL form: a quoted literal, or an
    ''' expression or variable from the surrounding batch.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AuditLog_WithinSourceInsert(ByVal typAuditLog As cls_AuditLog, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAuditLog

                sSQL = " INSERT INTO [AuditLog] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [UserID] "
                sSQL = sSQL & ", [AuditTime] "
                sSQL = sSQL & ", [SourceEnum] "
                sSQL = sSQL & ", [ActionEnum] "
                sSQL = sSQL & ", [SourceIPAddress] "
                sSQL = sSQL & ", [SourcePCName] "
                sSQL = sSQL & ", [ReferenceCode] "
                sSQL = sSQL & ", [LangID] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [AuditLogStandardMessageID] "
                sSQL = sSQL & ", [VersionNumber] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                ' Unlike GetSQL_Insert_AuditLog, this path does not write the user ID back into
                ' typAuditLog.
                sSQL = sSQL & "  " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", getdate() "

                sSQL = sSQL & ", " & CStr(.SourceEnum)
                sSQL = sSQL & ", " & CStr(.ActionEnum)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SourceIPAddress)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SourcePCName)
                ' ReferenceCode is inserted as raw SQL text; an unquoted word here would be read
                ' as a column or variable name.
                sSQL = sSQL & ", " & .ReferenceCode
                sSQL = sSQL & ", " & typConnection.chlHandler.Language.CurrentLanguageID
                ' Description is inserted as raw SQL text, the same as ReferenceCode above.
                sSQL = sSQL & ", " & .Description
                sSQL = sSQL & ", " & .AuditLogStandardMessageID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler._sApplicationVersion)
                sSQL = sSQL & " ) "


            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function
    ' ''' <summary>
    ' ''' Generate UPDATE SQL for clsStructures.cls_AuditLog structure
    ' ''' </summary>
    ' ''' <param name="typAuditLog">clsStructures.cls_AuditLog structure containing data to update</param>
    ' ''' <returns>SQL to update record</returns>
    ' ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_AuditLog(ByVal typAuditLog As cls_AuditLog, ByVal typConnection As clsConnectionVars) As String
        ' Builds an UPDATE that rewrites every column except ID, using the record's own UserID,
        ' AuditTime and VersionNumber, and the current language for LangID.
        Dim sSQL As String = ""
        Try
            With typAuditLog
                sSQL = " UPDATE [AuditLog] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [UserID] = " & .UserID
                ' Here AuditTime is always taken from the record, so a record that was never
                ' populated writes its default date.
                sSQL = sSQL & ", [AuditTime] = " & typConnection.dbcConnector.Date2SQL(.AuditTime)
                sSQL = sSQL & ", [SourceEnum] = " & CStr(.SourceEnum)
                sSQL = sSQL & ", [ActionEnum] = " & CStr(.ActionEnum)
                sSQL = sSQL & ", [SourceIPAddress] = " & typConnection.dbcConnector.Str2SQL(.SourceIPAddress)
                sSQL = sSQL & ", [SourcePCName] = " & typConnection.dbcConnector.Str2SQL(.SourcePCName)
                sSQL = sSQL & ", [ReferenceCode] = " & typConnection.dbcConnector.Str2SQL(.ReferenceCode)
                sSQL = sSQL & ", [LangID] = " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [AuditLogStandardMessageID] = " & .AuditLogStandardMessageID
                ' The update keeps the record's VersionNumber, unlike the insert, which stamps the
                ' running version.
                sSQL = sSQL & ", [VersionNumber] = " & typConnection.dbcConnector.Str2SQL(.VersionNumber)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' Only the row whose ID matches is changed; an ID that matches no row gives a
                ' statement that succeeds and affects nothing.
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE by ID only; the other fields of typAuditLog are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_AuditLog(ByVal typAuditLog As cls_AuditLog, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [AuditLog] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typAuditLog.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Row Retrieval"
    ' ''' <summary>Get SQL Statement to return AuditLog record</summary>
    ' ''' <param name="typConnection"></param>
    ' ''' <param name="sCondition">Selection Condition (suitable for WHERE clause)</param>
    ' ''' <returns>SQL statement</returns>
    ' ''' <remarks></remarks>
    Public Shared Function GetSQL_AuditLog(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Builds the SELECT for every AuditLog column in the order Populate_AuditLog reads them by
        ' name.
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [UserID] "
            sSQL = sSQL & ", [AuditTime] "
            sSQL = sSQL & ", [SourceEnum] "
            sSQL = sSQL & ", [ActionEnum] "
            sSQL = sSQL & ", [SourceIPAddress] "
            sSQL = sSQL & ", [SourcePCName] "
            sSQL = sSQL & ", [ReferenceCode] "
            sSQL = sSQL & ", [LangID] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [AuditLogStandardMessageID] "
            sSQL = sSQL & ", [VersionNumber] "
            sSQL = sSQL & " FROM [AuditLog] "
            ' sCondition is appended straight after the FROM clause, so it must carry its own
            ' leading space and WHERE keyword, as in " WHERE [ID] = 5". When it is left at its
            ' default, the statement selects every row.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The Long overload turns an ID into a WHERE clause and hands it to the String overload. For
    ''' ID 42 the clause is " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetAuditLog(ByVal lAuditLogID As Long, ByVal typConnection As clsConnectionVars) As cls_AuditLog
        Dim typAuditLog As New cls_AuditLog
        Try
            typAuditLog = GetAuditLog(" WHERE [ID] = " & lAuditLogID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return typAuditLog
    End Function


    ' ''' <summary>
    ' ''' Returns the selected AuditLog into clsStructures.cls_AuditLog structure
    ' ''' </summary>
    ' ''' <param name="sSearchClause">Selection Condition (suitable for WHERE clause)</param>
    ' ''' <param name="typConnection"></param>
    ' ''' <returns>clsStructures.cls_AuditLog structure</returns>
    ' ''' <remarks></remarks>
    Public Shared Function GetAuditLog(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_AuditLog
        ' Runs GetSQL_AuditLog with the caller's clause and populates from row 0, so when several
        ' rows match only the first one returned is used.
        Dim dtsDataset As DataSet
        Dim typAuditLog As New cls_AuditLog
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_AuditLog(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result gives a default cls_AuditLog rather than Nothing, so callers may
            ' read its fields without a null check.
            typAuditLog = Populate_AuditLog(dtsDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return typAuditLog
    End Function
#End Region


    ''' <summary>
    ''' Returns insert SQL for a new entry instead of running it, so the caller can put it into its
    ''' own batch. Unlike AuditLog, it does not check the ALLOW_INSERT setting.
    ''' </summary>
    Public Shared Function GetSQLAuditLog(ByVal eSourceName As EnumAuditLog_SourceName, ByVal eAuditAction As EnumAuditLog_Action, ByVal sReferenceCode As String, ByVal sDescription As String, ByVal typConnection As clsConnectionVars) As String
        Dim typAuditLog As New cls_AuditLog
        Dim sSql As String = ""
        Try
            ' Populate Audit Log as required
            typAuditLog.ActionEnum = eAuditAction
            typAuditLog.Description = sDescription
            typAuditLog.SourceEnum = eSourceName
            ' Machine name and local IP identify the workstation that produced the entry.
            typAuditLog.SourcePCName = Environment.MachineName.ToString
            typAuditLog.SourceIPAddress = clsCommonFunctions.GetLocalIPAddress(typConnection)
            typAuditLog.ReferenceCode = sReferenceCode
            ' A standard message ID of 0 is written as a literal 0, marking free-text entries. The
            ' SQL then comes from GetSQL_Insert_AuditLog with its defaults: the current user and
            ' getdate().
            typAuditLog.AuditLogStandardMessageID = 0


            ' Get SQL Insert
            sSql = GetSQL_Insert_AuditLog(typAuditLog, typConnection)

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Same field setup as GetSQLAuditLog, but the SQL comes from the WithinSourceInsert builder,
    ''' so sReferenceCode and sDescription must already be SQL expressions or quoted literals.
    ''' </summary>
    Public Shared Function GetSQLAuditLog_WithinSourceInsert(ByVal eSourceName As EnumAuditLog_SourceName, ByVal eAuditAction As EnumAuditLog_Action, ByVal sReferenceCode As String, ByVal sDescription As String, ByVal typConnection As clsConnectionVars) As String
        Dim typAuditLog As New cls_AuditLog
        Dim sSql As String = ""
        Try
            ' Populate Audit Log as required
            typAuditLog.ActionEnum = eAuditAction
            typAuditLog.Description = sDescription
            typAuditLog.SourceEnum = eSourceName
            typAuditLog.SourcePCName = Environment.MachineName.ToString
            typAuditLog.SourceIPAddress = clsCommonFunctions.GetLocalIPAddress(typConnection)
            typAuditLog.ReferenceCode = sReferenceCode
            typAuditLog.AuditLogStandardMessageID = 0


            ' Get SQL Insert
            sSql = GetSQL_Insert_AuditLog_WithinSourceInsert(typAuditLog, typConnection)

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSql
    End Function

    ' ''' <summary>
    ' ''' Add AuditLog Record
    ' ''' </summary>
    ' ''' <param name="eSourceName">Audit Source</param>
    ' ''' <param name="eAuditAction">Audit Action</param>
    ' ''' <param name="sReferenceCode">Reference Code Description</param>
    ' ''' <param name="sDescription">What Happened</param>
    ' ''' <param name="typConnection"></param>
    ' ''' <param name="bWithinTransaction">Is the audit log being inserted within a transaction?</param>
    ' ''' <remarks></remarks>
    Public Shared Sub AuditLog(ByVal eSourceName As EnumAuditLog_SourceName, ByVal eAuditAction As EnumAuditLog_Action, ByVal sReferenceCode As String, ByVal sDescription As String, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False)
        ' Writes one audit row immediately, unless auditing is switched off. Nothing is returned;
        ' failures are only reported through Err_Handler.
        Try
            ' Audit Log
            Dim typAuditLog As New cls_AuditLog

            ' The ALLOW_INSERT value is read from the AUDIT_LOG group of default values on every
            ' call, so changing the setting takes effect without a restart.
            Dim typDefaultValue As New clsDefaultValueVar(typConnection, "AUDIT_LOG")
            Dim sAllowInsert As String = typDefaultValue.GetValue("ALLOW_INSERT", clsDefaultValueVar.EnumReturnValue.DefaultValue)

            ' Both sides go through Val, so they are compared as numbers. For example, if the
            ' setting and the No value both parse to 0, the sub exits before building anything.
            If Val(sAllowInsert) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.No)) Then
                Exit Sub
            End If

            ' Populate Audit Log as required
            typAuditLog.ActionEnum = eAuditAction
            typAuditLog.Description = sDescription
            typAuditLog.SourceEnum = eSourceName
            typAuditLog.SourcePCName = Environment.MachineName.ToString
            typAuditLog.SourceIPAddress = clsCommonFunctions.GetLocalIPAddress(typConnection)
            typAuditLog.ReferenceCode = sReferenceCode
            typAuditLog.AuditLogStandardMessageID = 0
            ' VersionNumber is filled here for completeness, but the insert SQL stamps the
            ' application version itself. InsertAuditLog is then called without
            ' bUseTypUserAndTime, so the current user and getdate() are recorded.
            typAuditLog.VersionNumber = typConnection.chlHandler._sApplicationVersion

            ' Insert Audit Log Record
            InsertAuditLog(typAuditLog, typConnection, bWithinTransaction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Decides whether GetComparisonResult should recurse into a field's value. It returns False
    ''' for values compared directly, and True for nested objects, lists and dictionaries.
    ''' </summary>
    Public Shared Function IsClassTypeField(ByVal fldInfo As System.Reflection.FieldInfo, ByVal objValue As Object, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim bIsEnum As Boolean = False
            Dim bIsGeneric As Boolean = False

            With fldInfo
                ' With a null value, the enum and generic tests stay False and the decision rests
                ' on the declared field type alone.
                If Not IsNothing(objValue) Then
                    bIsEnum = objValue.GetType.IsEnum
                End If
                If Not IsNothing(objValue) Then
                    bIsGeneric = objValue.GetType.IsGenericType
                End If

                ' A System type, a YesNoType field or an enum value is compared directly, except
                ' that a generic value such as a List(Of T) is always recursed into. So a String
                ' field gives False, a List(Of String) gives True, and a field of the program's
                ' own class type gives True.
                If (.FieldType.FullName.ToUpper.StartsWith("SYSTEM.") Or _
                    .FieldType.Name.ToUpper = "YESNOTYPE" Or _
                    bIsEnum) And Not bIsGeneric Then
                    bReturnValue = False
                Else
                    bReturnValue = True
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Filters out fields that change on every save, so they do not flood the diff. The match
    ''' ignores case.
    ''' </summary>
    Private Shared Function IgnoreField(ByVal miMemberInfo As System.Reflection.MemberInfo, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' If this throws, the function ends without a Return and so yields False, meaning the
            ' field is still compared.
            Return miMemberInfo.Name.ToUpper = "LASTUPDATED"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds a text diff between two versions of an object for use in an audit description.
    ''' Changed fields give "ID:x - Name | old | new" lines, added objects give "Name || value"
    ''' lines, and removed objects give "Name | value | " lines. It calls itself for array elements,
    ''' list and dictionary items and nested class fields, with Nothing on one side for items that
    ''' exist in only one version.
    ''' </summary>
    Public Shared Function GetComparisonResult(ByVal typOriginalObject As Object, ByVal typNewObject As Object, ByVal typConnection As clsConnectionVars, Optional ByVal sVariableName As String = "") As String
        Dim sComparisonResult As String = ""
        Try
            ' Each recursive call reads this setting again, so a large graph causes one settings
            ' lookup per visited object.
            Dim typAuditLogDefaultValues As New clsDefaultValueVar(typConnection, "AUDIT_LOG")
            Dim sAllowInsert As String = typAuditLogDefaultValues.GetValue("ALLOW_INSERT", clsDefaultValueVar.EnumReturnValue.DefaultValue)

            If Val(sAllowInsert) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.No)) Then
                Return sComparisonResult
            End If
            ' Two Nothing values mean there is nothing to compare, which also ends recursion into
            ' empty slots.
            If IsNothing(typOriginalObject) And IsNothing(typNewObject) Then
                Return sComparisonResult
            End If

            'Loop through Public Fields
            Dim lGreatest As Object
            Dim sName As String = ""
            Dim sComparisonResult_Temp As String = ""
            ' Arrays are indexed through Object with late binding, so this file needs Option
            ' Strict Off. When either side is Nothing, the other side's length drives the loop.
            If IsArray(typOriginalObject) Or IsArray(typNewObject) Then
                If IsNothing(typOriginalObject) Then
                    lGreatest = typNewObject
                ElseIf IsNothing(typNewObject) Then
                    lGreatest = typOriginalObject
                Else
                    ' The longer array sets the loop length, so trailing elements that exist on
                    ' only one side are still reported as added or removed.
                    lGreatest = If(CType(typOriginalObject, Array).Length >= CType(typNewObject, Array).Length, typOriginalObject, typNewObject)
                End If

                ' For an old array of 3 and a new array of 5, indexes 0 to 2 are compared pairwise
                ' and indexes 3 and 4 are reported as added.
                For iCount As Integer = 0 To CType(lGreatest, Array).Length - 1
                    If IsNothing(typOriginalObject) Then
                        If IsNothing(typNewObject(iCount)) Then
                            sName = ""
                        Else
                            sName = typNewObject(iCount).GetType.Name & "(" & iCount & ")"
                        End If
                        sComparisonResult_Temp &= GetComparisonResult(Nothing, typNewObject(iCount), typConnection, sName)
                    ElseIf IsNothing(typNewObject) Then
                        If IsNothing(typOriginalObject(iCount)) Then
                            sName = ""
                        Else
                            sName = typOriginalObject(iCount).GetType.Name & "(" & iCount & ")"
                        End If
                        sComparisonResult_Temp &= GetComparisonResult(typOriginalObject(iCount), Nothing, typConnection, sName)
                    Else
                        ' Inside the loop, each index is sorted by which side still has an element
                        ' at that position.
                        If CType(typOriginalObject, Array).Length > iCount And CType(typNewObject, Array).Length > iCount Then
                            If IsNothing(typOriginalObject(iCount)) Then
                                sName = ""
                            Else
                                sName = typOriginalObject(iCount).GetType.Name & "(" & iCount & ")"
                            End If
                            sComparisonResult_Temp &= GetComparisonResult(typOriginalObject(iCount), typNewObject(iCount), typConnection, sName)
                        ElseIf CType(typOriginalObject, Array).Length > iCount And CType(typNewObject, Array).Length <= iCount Then
                            If IsNothing(typOriginalObject(iCount)) Then
                                sName = ""
                            Else
                                sName = typOriginalObject(iCount).GetType.Name & "(" & iCount & ")"
                            End If
                            sComparisonResult_Temp &= GetComparisonResult(typOriginalObject(iCount), Nothing, typConnection, sName)
                        ElseIf CType(typOriginalObject, Array).Length <= iCount And CType(typNewObject, Array).Length > iCount Then
                            If IsNothing(typNewObject(iCount)) Then
                                sName = ""
                            Else
                                sName = typNewObject(iCount).GetType.Name & "(" & iCount & ")"
                            End If
                            sComparisonResult_Temp &= GetComparisonResult(Nothing, typNewObject(iCount), typConnection, sName)
                        End If
                    End If
                Next
            Else
                ' The object exists only in the old version, so each plain field is listed with
                ' its old value.
                If Not IsNothing(typOriginalObject) And IsNothing(typNewObject) Then
                    ' Removed Object
                    For Each memInfo In typOriginalObject.GetType.GetMembers().Where(Function(f) Not f.Name.StartsWith("_"))
                        ' Only public fields are reported; properties and methods returned by
                        ' GetMembers are skipped, as are names starting with an underscore.
                        If memInfo.MemberType = System.Reflection.MemberTypes.Field Then
                            If Not IgnoreField(memInfo, typConnection) Then
                                ' GetMember returns every member with that name; the first one is
                                ' taken and cast to FieldInfo, which is valid because only Field
                                ' members reach this point.
                                Dim fldInfo As Reflection.FieldInfo = CType(typOriginalObject.GetType.GetMember(memInfo.Name)(0), System.Reflection.FieldInfo)
                                If Not IsNothing(fldInfo) Then
                                    ' A nested object is passed with Nothing as its new side, so
                                    ' its own fields are listed as removed too.
                                    If IsClassTypeField(fldInfo, fldInfo.GetValue(typOriginalObject), typConnection) Then
                                        sComparisonResult_Temp &= GetComparisonResult(fldInfo.GetValue(typOriginalObject), Nothing, typConnection)
                                    ElseIf (TypeOf (fldInfo.GetValue(typOriginalObject)) Is StringBuilder) Then

                                        Dim sbdText As StringBuilder = CType(fldInfo.GetValue(typOriginalObject), StringBuilder)
                                        ' An empty StringBuilder is left out, so a removed object
                                        ' does not produce a line for unused text buffers.
                                        If sbdText.Length > 0 Then
                                            sComparisonResult_Temp &= GetComparisonID(typOriginalObject, typConnection) & memInfo.Name & " | " & sbdText.ToString & " | " & vbNewLine
                                        End If
                                    Else
                                        ' Plain values are joined with & into the line, so each
                                        ' value is turned into its text form, and the trailing "|
                                        ' " leaves the new column empty.
                                        sComparisonResult_Temp &= GetComparisonID(typOriginalObject, typConnection) & memInfo.Name & " | " & fldInfo.GetValue(typOriginalObject) & " | " & vbNewLine
                                    End If
                                End If
                            End If
                        End If
                    Next
                ElseIf IsNothing(typOriginalObject) And Not IsNothing(typNewObject) Then
                    ' Added Object
                    For Each memInfo In typNewObject.GetType.GetMembers().Where(Function(f) Not f.Name.StartsWith("_"))
                        ' The object exists only in the new version, so each field that carries a
                        ' value is listed.
                        If memInfo.MemberType = System.Reflection.MemberTypes.Field Then
                            If Not IgnoreField(memInfo, typConnection) Then
                                Dim fldInfo As Reflection.FieldInfo = CType(typNewObject.GetType.GetMember(memInfo.Name)(0), System.Reflection.FieldInfo)
                                If Not IsNothing(fldInfo) Then
                                    If IsClassTypeField(fldInfo, fldInfo.GetValue(typNewObject), typConnection) Then
                                        sComparisonResult_Temp &= GetComparisonResult(Nothing, fldInfo.GetValue(typNewObject), typConnection)
                                    Else
                                        ' Nothing and empty-text values are skipped, so an added
                                        ' object lists only the fields that were actually filled
                                        ' in.
                                        If Not (fldInfo.GetValue(typNewObject) Is Nothing) AndAlso Len(fldInfo.GetValue(typNewObject).ToString()) > 0 Then

                                            If IsNumeric(fldInfo.GetValue(typNewObject).ToString()) Then

                                                ' Numeric zero is treated as unset. For example, a
                                                ' Qty of 0 is left out, while a Qty of 3 gives "ID:7
                                                ' - Qty || 3" when the object has an ID field of 7.
                                                If fldInfo.GetValue(typNewObject) <> 0 Then
                                                    sComparisonResult_Temp &= GetComparisonID(typNewObject, typConnection) & memInfo.Name & " || " & fldInfo.GetValue(typNewObject) & vbNewLine
                                                End If
                                            Else
                                                sComparisonResult_Temp &= GetComparisonID(typNewObject, typConnection) & memInfo.Name & " || " & fldInfo.GetValue(typNewObject).ToString() & vbNewLine
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                ElseIf Not IsNothing(typOriginalObject) And Not IsNothing(typNewObject) Then
                    ' Amended
                    If typOriginalObject.GetType.IsGenericType() Then
                        ' Both versions are generic, so they are treated as collections through
                        ' late-bound Count, Keys, ContainsKey and Item calls.
                        Dim typVariable As Object
                        Dim KeyIndex As Object

                        ' Dictionaries are recognised by their type name, which begins with
                        ' "Dictionary". Any other generic type is assumed to support Count and
                        ' Item(index) like a list.
                        If typOriginalObject.GetType.Name.ToUpper.StartsWith("DICTIONARY") Then

                            ' Get Greatest Count Dictionary
                            If typOriginalObject.Count >= typNewObject.Count Then
                                typVariable = typOriginalObject
                            Else
                                typVariable = typNewObject
                            End If

                            ' The keys of whichever dictionary has more entries are walked. A key
                            ' present on both sides is compared; a key present on one side only is
                            ' reported as removed or added.
                            For Each KeyIndex In typVariable.Keys
                                If typOriginalObject.ContainsKey(KeyIndex) And typNewObject.ContainsKey(KeyIndex) Then
                                    If typOriginalObject.Item(KeyIndex) Is Nothing Then
                                        sName = ""
                                    Else
                                        sName = typOriginalObject.Item(KeyIndex).GetType.Name & "(" & KeyIndex.ToString & ")"
                                    End If
                                    sComparisonResult_Temp &= GetComparisonResult(typOriginalObject.Item(KeyIndex), typNewObject.Item(KeyIndex), typConnection, sName)
                                ElseIf typOriginalObject.ContainsKey(KeyIndex) And Not typNewObject.ContainsKey(KeyIndex) Then
                                    If typOriginalObject.Item(KeyIndex) Is Nothing Then
                                        sName = ""
                                    Else
                                        sName = typOriginalObject.Item(KeyIndex).GetType.Name & "(" & KeyIndex.ToString & ")"
                                    End If
                                    sComparisonResult_Temp &= GetComparisonResult(typOriginalObject.Item(KeyIndex), Nothing, typConnection, sName)
                                ElseIf Not typOriginalObject.ContainsKey(KeyIndex) And typNewObject.ContainsKey(KeyIndex) Then
                                    If typNewObject.Item(KeyIndex) Is Nothing Then
                                        sName = ""
                                    Else
                                        sName = typNewObject.Item(KeyIndex).GetType.Name & "(" & KeyIndex.ToString & ")"
                                    End If
                                    sComparisonResult_Temp &= GetComparisonResult(Nothing, typNewObject.Item(KeyIndex), typConnection, sName)

                                End If
                            Next
                        Else
                            ' Get Greatest Count List
                            If typOriginalObject.Count >= typNewObject.Count Then
                                typVariable = typOriginalObject
                            Else
                                typVariable = typNewObject
                            End If

                            ' Lists are compared by position in the same way as arrays, up to the
                            ' larger Count.
                            For iCount As Integer = 0 To typVariable.Count - 1
                                If typOriginalObject.Count > iCount And typNewObject.Count > iCount Then
                                    If typOriginalObject.Item(iCount) Is Nothing Then
                                        sName = ""
                                    Else
                                        sName = typOriginalObject.Item(iCount).GetType.Name & "(" & iCount & ")"
                                    End If
                                    sComparisonResult_Temp &= GetComparisonResult(typOriginalObject.Item(iCount), typNewObject.Item(iCount), typConnection, sName)
                                ElseIf typOriginalObject.Count > iCount And typNewObject.Count <= iCount Then
                                    If typOriginalObject.Item(iCount) Is Nothing Then
                                        sName = ""
                                    Else
                                        sName = typOriginalObject.Item(iCount).GetType.Name & "(" & iCount & ")"
                                    End If
                                    sComparisonResult_Temp &= GetComparisonResult(typOriginalObject.Item(iCount), Nothing, typConnection, sName)
                                ElseIf typOriginalObject.Count <= iCount And typNewObject.Count > iCount Then
                                    If typNewObject.Item(iCount) Is Nothing Then
                                        sName = ""
                                    Else
                                        sName = typNewObject.Item(iCount).GetType.Name & "(" & iCount & ")"
                                    End If
                                    sComparisonResult_Temp &= GetComparisonResult(Nothing, typNewObject.Item(iCount), typConnection, sName)
                                End If
                            Next
                        End If
                    Else
                        ' Wasn't a generic value
                        For Each memInfo In typOriginalObject.GetType.GetMembers().Where(Function(f) Not f.Name.StartsWith("_"))
                            ' Both versions are plain objects: each public field is read from both
                            ' by name. The field list comes from the old object's type, so fields
                            ' that only the new type declares are not visited.
                            If memInfo.MemberType = System.Reflection.MemberTypes.Field Then
                                If Not IgnoreField(memInfo, typConnection) Then
                                    Dim fldInfo_Original As Reflection.FieldInfo = CType(typOriginalObject.GetType.GetMember(memInfo.Name)(0), System.Reflection.FieldInfo)
                                    Dim fldInfo_New As Reflection.FieldInfo = CType(typNewObject.GetType.GetMember(memInfo.Name)(0), System.Reflection.FieldInfo)
                                    If Not IsNothing(fldInfo_Original) And Not IsNothing(fldInfo_New) Then
                                        ' Nested class values recurse with the field's name passed
                                        ' along.
                                        If IsClassTypeField(fldInfo_Original, fldInfo_Original.GetValue(typOriginalObject), typConnection) Then
                                            sComparisonResult_Temp &= GetComparisonResult(fldInfo_Original.GetValue(typOriginalObject), fldInfo_New.GetValue(typNewObject), typConnection, memInfo.Name)
                                        ElseIf TypeOf fldInfo_Original.GetValue(typOriginalObject) Is DataView OrElse TypeOf fldInfo_New.GetValue(typNewObject) Is DataView Then
                                            ' Do nothing
                                        ElseIf TypeOf fldInfo_Original.GetValue(typOriginalObject) Is DataSet OrElse TypeOf fldInfo_New.GetValue(typNewObject) Is DataSet Then
                                            ' Do nothing
                                        ElseIf TypeOf fldInfo_Original.GetValue(typOriginalObject) Is Bitmap OrElse TypeOf fldInfo_New.GetValue(typNewObject) Is Bitmap Then
                                            ' Do Nothing
                                        ElseIf TypeOf fldInfo_Original.GetValue(typOriginalObject) Is Hashtable OrElse TypeOf fldInfo_New.GetValue(typNewObject) Is Hashtable Then
                                            ' Do Nothing
                                        ElseIf TypeOf fldInfo_Original.GetValue(typOriginalObject) Is StringBuilder OrElse TypeOf fldInfo_New.GetValue(typNewObject) Is StringBuilder Then
                                            ' A null StringBuilder is treated as empty, so a
                                            ' buffer going from Nothing to empty text is not
                                            ' reported as a change.
                                            Dim sbdText_Original As StringBuilder = If(CType(fldInfo_Original.GetValue(typOriginalObject), StringBuilder), New StringBuilder)
                                            Dim sbdText_New As StringBuilder = If(CType(fldInfo_New.GetValue(typNewObject), StringBuilder), New StringBuilder)

                                            If sbdText_Original.ToString <> sbdText_New.ToString Then
                                                If sbdText_Original.Length > 0 Or sbdText_New.Length > 0 Then
                                                    sComparisonResult_Temp &= GetComparisonID(typNewObject, typConnection) & memInfo.Name & " | " & sbdText_Original.ToString & " | " & sbdText_New.ToString & vbNewLine
                                                End If
                                            End If
                                        ElseIf IsArray(fldInfo_Original.GetValue(typOriginalObject)) Or _
                                               IsArray(fldInfo_New.GetValue(typNewObject)) Then
                                            sComparisonResult_Temp &= GetComparisonResult(fldInfo_Original.GetValue(typOriginalObject), fldInfo_New.GetValue(typNewObject), typConnection)
                                        Else
                                            ' The <> comparison is late-bound, so mixed types such
                                            ' as a number and numeric text follow Visual Basic's
                                            ' conversion rules. The Len test keeps out changes
                                            ' where both sides are empty.
                                            If fldInfo_Original.GetValue(typOriginalObject) <> fldInfo_New.GetValue(typNewObject) AndAlso (Len(fldInfo_Original.GetValue(typOriginalObject)) > 0 _
                                                    Or Len(fldInfo_New.GetValue(typNewObject)) > 0) Then
                                                ' Only save not empty differences
                                                If IsNumeric(fldInfo_Original.GetValue(typOriginalObject)) And IsNumeric(fldInfo_New.GetValue(typNewObject)) Then
                                                    ' When both values are numeric, a change is reported
                                                    ' unless both are zero, which the <> test above
                                                    ' already rules out; the check guards the formatting
                                                    ' step below.
                                                    If fldInfo_Original.GetValue(typOriginalObject) <> 0 Or _
                                                       fldInfo_New.GetValue(typNewObject) <> 0 Then
                                                        ' For an object with ID 12 whose Qty changes from 5
                                                        ' to 7, the line reads "ID:12 - Qty | 5 | 7".
                                                        ' GetComparisonID is taken from the new object.
                                                        sComparisonResult_Temp &= GetComparisonID(typNewObject, typConnection) & memInfo.Name & " | " & fldInfo_Original.GetValue(typOriginalObject) & " | " & fldInfo_New.GetValue(typNewObject) & vbNewLine
                                                    End If
                                                Else
                                                    sComparisonResult_Temp &= GetComparisonID(typNewObject, typConnection) & memInfo.Name & " | " & fldInfo_Original.GetValue(typOriginalObject) & " | " & fldInfo_New.GetValue(typNewObject) & vbNewLine
                                                End If

                                            End If
                                        End If
                                    ElseIf Not IsNothing(fldInfo_Original) And IsNothing(fldInfo_New) Then
                                        ' A field found on only one side is handed on with Nothing
                                        ' for the missing side.
                                        sComparisonResult_Temp &= GetComparisonResult(fldInfo_Original.GetValue(typOriginalObject), Nothing, typConnection)
                                    ElseIf Not IsNothing(fldInfo_New) And IsNothing(fldInfo_Original) Then
                                        sComparisonResult_Temp &= GetComparisonResult(Nothing, fldInfo_Original.GetValue(typOriginalObject), typConnection)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            'Save results
            If sComparisonResult_Temp.Trim <> "" Then
                ' A leading line break separates the diff from whatever text the caller puts
                ' before it. A result that is only whitespace is dropped, so nested calls with no
                ' changes add nothing.
                sComparisonResult = vbNewLine & sComparisonResult_Temp
            End If
            'Remove excessive new lines
            sComparisonResult = sComparisonResult.Replace(vbNewLine & vbNewLine & vbNewLine, vbNewLine & vbNewLine)
            ' The collapse runs twice because Replace does not overlap matches. A run of four line
            ' breaks becomes three after the first pass and two after the second.
            sComparisonResult = sComparisonResult.Replace(vbNewLine & vbNewLine & vbNewLine, vbNewLine & vbNewLine)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sComparisonResult
    End Function

    ''' <summary>
    ''' Returns "ID:n - " when the object has a public field called ID, and an empty string
    ''' otherwise, so diff lines from objects without IDs start directly with the field name.
    ''' </summary>
    Public Shared Function GetComparisonID(ByVal typObject As Object, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try
            Dim IDFldInfo As System.Reflection.FieldInfo
            ' GetMember gives an empty array, not Nothing, when no member matches, so the Length
            ' test is the one that decides.
            If typObject.GetType.GetMember("ID") Is Nothing OrElse typObject.GetType.GetMember("ID").Length = 0 Then
                IDFldInfo = Nothing
            Else
                ' The cast assumes ID is a field; a property named ID fails the cast, is reported,
                ' and yields an empty prefix.
                IDFldInfo = CType(typObject.GetType.GetMember("ID")(0), System.Reflection.FieldInfo)
            End If
            If IDFldInfo Is Nothing Then
                sResult = ""
            Else
                ' For an ID field holding 42, the prefix is "ID:42 - ".
                sResult &= "ID:" & IDFldInfo.GetValue(typObject) & " - "
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Loads one audit entry, fills the AuditLog_Detail print template with its data, splits the
    ''' description across pages and opens a print preview. It returns True only when at least one
    ''' page was produced and handed to the preview.
    ''' </summary>
    Public Shared Function Print(ByVal lAuditLogID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            ' Print Audit Log Entry
            Dim sTemplate As String = ""
            Dim pageSize As New SizeF(0, 0)
            Dim fntPrinting As Font
            Dim nHeight As Integer
            Dim nWidth As Integer

            ' lCharCountFrom receives, after each wrap call, the number of characters that went
            ' onto the page, and the loop advances by that amount.
            Dim lCharCountFrom As Long = 1
            Dim typAuditLog As New cls_AuditLog
            Dim sWrappedText As String = ""
            Dim sFullDescription As String = ""
            Dim sHandledPID As String

            Dim sPages() As String


            Dim htNewImages As New Hashtable


            ' Mid is 1-based, so the read position starts at 1, not 0.
            Dim nCharStart As Long = 1

            ' The printing system's graphics object is used only to measure text, so the wrapping
            ' matches the font and units that are set up here.
            Dim printingSystem As New DevExpress.XtraPrinting.PrintingSystem()
            Dim graph As DevExpress.XtraPrinting.BrickGraphics = printingSystem.Graph
            ' Set the page measurement unit to millimetres.
            graph.PageUnit = System.Drawing.GraphicsUnit.Millimeter
            Dim dsData As DataSet = New DataSet

            Dim htParameters As New Hashtable

            Dim sToday As String = ""

            ' Get Today's Date
            sToday = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")
            fntPrinting = New Font("Arial", 10, FontStyle.Regular)
            ' Width and height form the text area passed to GetWrapText, measured in the
            ' millimetre units set on the graph above.
            nWidth = 196
            nHeight = 237

            ' sPages starts with zero elements, so an empty description leaves it empty and no
            ' preview is shown.
            ReDim sPages(-1)
            ' Get Audit Log Record
            typAuditLog = GetAuditLog(lAuditLogID, typConnection)

            ' Add Parameters required
            htParameters("%AuditLogID%") = lAuditLogID

            ' Get Printing Template
            If clsPrinting.GetPrintingData("AuditLog_Detail", dsData, sTemplate, htNewImages, typConnection, htParameters) Then

                ' Each pass produces one page. The loop ends once the read position moves past the
                ' end of the description. It relies on GetWrapText reporting a positive character
                ' count, because a count of 0 would repeat the same page.
                Do While nCharStart > 0 And nCharStart <= typAuditLog.Description.Length
                    ReDim Preserve sPages(sPages.Length)

                    ' Wraps the remaining description from nCharStart to fit one page area and
                    ' reports how many characters it used.
                    sWrappedText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(pageSize, _
                                                                                         Mid(typAuditLog.Description, CInt(nCharStart)), nWidth, _
                                                                                         nHeight, graph, fntPrinting, lCharCountFrom)
                    sFullDescription = sWrappedText
                    ' The page text is HTML-encoded before it goes into the template, so
                    ' characters such as < or & in the description show literally.
                    sFullDescription = System.Web.HttpUtility.HtmlEncode(sFullDescription)

                    ' For a 2500-character description where the first page takes 1200 characters,
                    ' nCharStart goes from 1 to 1201, and the next page starts there.
                    nCharStart = nCharStart + lCharCountFrom

                    Dim dtTable As DataTable = dsData.Tables(0)

                    ' The template is copied fresh for every page, so placeholders are filled
                    ' again on each one. Table 0 row 0 must supply Username, AuditTime,
                    ' AuditSource and ActionDesc for the entry, and table 1 row 0 must supply
                    ' CompanyInformation.
                    sHandledPID = sTemplate.Replace("%Description%", sFullDescription)
                    sHandledPID = sHandledPID.Replace("%Username%", System.Web.HttpUtility.HtmlEncode(dtTable.Rows(0)("Username").ToString))
                    sHandledPID = sHandledPID.Replace("%AuditTime%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(dtTable.Rows(0)("AuditTime")), "DATE_AndTime")))
                    sHandledPID = sHandledPID.Replace("%AuditSource%", System.Web.HttpUtility.HtmlEncode(dtTable.Rows(0)("AuditSource").ToString))
                    sHandledPID = sHandledPID.Replace("%ActionDesc%", System.Web.HttpUtility.HtmlEncode(dtTable.Rows(0)("ActionDesc").ToString))
                    dtTable = Nothing


                    sHandledPID = Replace(sHandledPID, "%CompanyInformation%", System.Web.HttpUtility.HtmlEncode(dsData.Tables(1).Rows(0)("CompanyInformation").ToString), 1, -1, CompareMethod.Text)

                    ' This runs after the exact-case %Username% replacement above, so that one
                    ' shows the entry's user. This case-insensitive pass then fills any other
                    ' casing, such as %USERNAME%, with the user who is printing.
                    sHandledPID = Replace(sHandledPID, "%UserName%", typConnection.chlHandler.UserName, 1, -1, CompareMethod.Text)
                    sHandledPID = Replace(sHandledPID, "%PrintedOn%", sToday, 1, -1, CompareMethod.Text)

                    sPages(sPages.Length - 1) = sHandledPID

                Loop
            End If


            ' Page numbers are added only after the loop, because the total count is not known
            ' until every page exists.
            If sPages.Length > 0 Then

                ' Now Add Page Numbers
                For nCount As Integer = 0 To sPages.Length - 1
                    ' Each page gets "n / total", so the second of three pages shows "2 / 3".
                    sPages(nCount) = sPages(nCount).Replace("%PageNo%", CStr(nCount + 1) & " / " & CStr(sPages.Length))
                Next

                ' The preview receives the finished HTML pages together with any images that
                ' GetPrintingData returned for the template.
                clsPrinting.PrintPreviewObject.PrintPreview(sPages, typConnection.chlHandler.ApplicationObject, htNewImages, Nothing)
                bSuccess = True
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bSuccess
    End Function

End Class
