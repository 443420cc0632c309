' Reads and writes rows of the SMSTemplate table by building SQL text and running it through the
' connection's dbcConnector, with every failure reported through the connection's
' chlHandler.Err_Handler. Reads go through GetSQL_SMSTemplate, then the connector's GetDataSet,
' then Populate_SMSTemplate, which copies the first matching row into a cls_SMSTemplate. Inserts
' and updates take a set order of calls: BeginTransaction, build the SQL, ExecTransaction, then
' CommitTransaction on success or RollbackTransaction on failure. The existence checks run a
' SELECT and turn the connector's three-way empty/non-empty/error result into a Boolean, and each
' check handles the error case in its own way. The GetDetails implementation hands lookup-by-name
' requests to a shared common helper.
Imports ICS_Enums
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Almost every member is Shared and takes the connection object per call; only GetDetails needs an
''' instance, because it implements iGetDetails.
''' </summary>
Public Class clsSMSTemplate
Implements iGetDetails
#Region "General Populating Functions"
    ''' <summary>
    ''' Populate SMSTemplate
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Shared Function Populate_SMSTemplate(  _
                                            ByVal dtsDataset As DataSet, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal iRow As Integer = 0 _
                                            ) As cls_SMSTemplate

        ' Created before the Try, so the caller always gets an object back: default values when
        ' the dataset is empty, or whatever fields were filled before an exception.
        Dim typSMSTemplate As New cls_SMSTemplate      ' Structure to return

        Try
            ' DatasetIsEmpty gives a tri-state result: Error when the dataset could not be
            ' checked, True when it holds no rows, and False when there is data to read.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

                ' An empty result leaves every field at its default (ID 0, empty strings, Active =
                ' Yes), and callers cannot tell this apart from a real row except by that ID.
                Case TrueFalseErrorType.True
                    ' Do Nothing

                Case TrueFalseErrorType.False
                    ' Only the one row at iRow in the first table is read; a value past the last
                    ' row throws, which the Catch below reports.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Normal Fields
                        typSMSTemplate.ID = .Item("ID")
                        typSMSTemplate.TemplateName = .Item("TemplateName").ToString
                        typSMSTemplate.TemplateForID = .Item("TemplateForID")
                        typSMSTemplate.ReceiverTelephoneTypeID = .Item("ReceiverTelephoneTypeID")
                        ' The two date columns are guarded against NULL and keep Date's default
                        ' value when the database has none.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typSMSTemplate.LastUpdated = .Item("LastUpdated")
                        End If
                        typSMSTemplate.LastUserID = .Item("LastUserID")
                        typSMSTemplate.Note = .Item("Note").ToString
                        typSMSTemplate.CreateByID = .Item("CreateByID")
                        If Not IsDBNull(.Item("CreateDate")) Then
                            typSMSTemplate.CreateDate = .Item("CreateDate")
                        End If
                        typSMSTemplate.Active = .Item("Active")
                        typSMSTemplate.Message = .Item("Message").ToString
                        typSMSTemplate.SMSSetupID = .Item("SMSSetupID")

                    End With
            End Select
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try

        ' Returned even after Err_Handler has run, so a failed read cannot be told apart from a
        ' successful one by the return value alone.
        Return typSMSTemplate

    End Function
#End Region

#Region "General Templating Functions"
    ''' <summary>
    ''' Updates values in the SMSTemplate table
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function UpdateSMSTemplate(  _
                                    ByVal typSMSTemplate As cls_SMSTemplate, _
                                    ByVal typConnection As clsConnectionVars _
                                    ) As Boolean

        ' The function's name doubles as its result variable; it stays False unless both the
        ' execute and the commit succeed.
        UpdateSMSTemplate = False

        Try
            Dim sSQL As String = ""

            ' Must begin the SQL transaction
            typConnection.dbcConnector.BeginTransaction()

            ' Append all the update statements into one statement
            sSQL = GetSQL_Update_SMSTemplate(typSMSTemplate, typConnection)

            ' Execute the update statement
            UpdateSMSTemplate = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit the transaction if and only if the succesfully updated the values in the table
            If UpdateSMSTemplate Then
                ' A failed commit also sets the result to False, so the rollback below runs for an
                ' execute failure and for a commit failure alike.
                UpdateSMSTemplate = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Report error if cannot assign values
            If Not UpdateSMSTemplate Then
                ' Rollback comes before the error report, so the transaction is closed no matter
                ' what Err_Handler does.
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch err As Exception
            ' Exceptions thrown after BeginTransaction (for example while building the SQL) still
            ' roll back the open transaction.
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try

    End Function
#End Region

#Region "SMSTemplate Setting"

    ' insert SMSTemplate
    Public Shared Function InsertSMSTemplate(ByVal typSMSTemplate As cls_SMSTemplate, ByVal typConnection As clsConnectionVars) As Boolean

        ' Follows the same begin / execute / commit-or-rollback order as UpdateSMSTemplate.
        InsertSMSTemplate = False

        Try
            Dim sSQL As String = ""

            ' Must begin the SQL transaction
            typConnection.dbcConnector.BeginTransaction()

            ' Append all the insert statements into one statement
            sSQL = GetSQL_Insert_SMSTemplate(typSMSTemplate, typConnection)

            ' Execute the insert statement
            InsertSMSTemplate = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit the transaction if and only if the succesfully updated the values in the table
            If InsertSMSTemplate Then
                ' The result becomes the commit's own outcome, so a row that was inserted but not
                ' committed is reported as a failure.
                InsertSMSTemplate = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Report error if cannot assign values
            If Not InsertSMSTemplate Then

                ' Rollback comes before the report, as in the update path.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Unlike the update path, the connector's stored error is cleared once reported,
                ' so a later failure check does not pick up this insert's exception.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch err As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Sets Active to 0 on every template that shares the given TemplateForID except the one with
    ''' lTemplateID, leaving that one as the only possible active template of that kind. This runs
    ''' through ExecSQL with no transaction, so it is not rolled back together with an insert or
    ''' update.
    ''' </summary>
    Public Shared Function UpdateTemplateFor_InActive(ByVal lTemplateForID As Long, ByVal lTemplateID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateTemplateFor_InActive = False
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE [SMSTemplate] "
            sSQL += " SET "
            sSQL += " [Active] = 0"
            sSQL += " WHERE "
            ' Example: TemplateForID 5 and template 12 give "... WHERE [TemplateForID] = 5 AND
            ' [ID] <> 12", which turns off every other kind-5 template.
            sSQL += " [TemplateForID] = " & lTemplateForID
            sSQL += " AND [ID] <> " & lTemplateID
            UpdateTemplateFor_InActive = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdateTemplateFor_InActive Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try
    End Function

    ' SQL Insert SMSTemplate
    Public Shared Function GetSQL_Insert_SMSTemplate(ByVal typSMSTemplate As cls_SMSTemplate, ByVal typConnection As clsConnectionVars) As String

        ' Returns an empty string if building the text throws, so a caller passing the result on
        ' runs no SQL.
        GetSQL_Insert_SMSTemplate = ""

        Try
            With typSMSTemplate
                ' The column list and the VALUES list below must stay in the same order and have
                ' the same count; a column added to one needs its value in the same place in the
                ' other.
                GetSQL_Insert_SMSTemplate = " INSERT INTO [SMSTemplate] "
                GetSQL_Insert_SMSTemplate += " ( "
                GetSQL_Insert_SMSTemplate += "  [TemplateName] "
                GetSQL_Insert_SMSTemplate += ", [TemplateForID] "
                GetSQL_Insert_SMSTemplate += ", [ReceiverTelephoneTypeID] "
                GetSQL_Insert_SMSTemplate += ", [LastUpdated] "
                GetSQL_Insert_SMSTemplate += ", [LastUserID] "
                GetSQL_Insert_SMSTemplate += ", [Note] "
                GetSQL_Insert_SMSTemplate += ", [CreateByID] "
                GetSQL_Insert_SMSTemplate += ", [CreateDate] "
                GetSQL_Insert_SMSTemplate += ", [Active] "
                GetSQL_Insert_SMSTemplate += ", [Message] "
                GetSQL_Insert_SMSTemplate += ", [SMSSetupID] "
                GetSQL_Insert_SMSTemplate += " ) "
                GetSQL_Insert_SMSTemplate += " VALUES "
                GetSQL_Insert_SMSTemplate += " ( "
                ' String fields go through Str2SQL and date fields through Date2SQL; numeric
                ' fields are concatenated as they are.
                GetSQL_Insert_SMSTemplate += "  " & typConnection.dbcConnector.Str2SQL(.TemplateName)
                GetSQL_Insert_SMSTemplate += ", " & .TemplateForID
                GetSQL_Insert_SMSTemplate += ", " & .ReceiverTelephoneTypeID
                ' LastUpdated is set from the database server's clock with getdate(), and the
                ' object's LastUpdated value is not used.
                GetSQL_Insert_SMSTemplate += ", getdate() "
                GetSQL_Insert_SMSTemplate += ", " & .LastUserID
                GetSQL_Insert_SMSTemplate += ", " & typConnection.dbcConnector.Str2SQL(.Note)
                GetSQL_Insert_SMSTemplate += ", " & .CreateByID
                ' CreateDate is written from the object, so an object whose CreateDate was never
                ' set sends Date's default value.
                GetSQL_Insert_SMSTemplate += ", " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                GetSQL_Insert_SMSTemplate += ", " & .Active
                GetSQL_Insert_SMSTemplate += ", " & typConnection.dbcConnector.Str2SQL(.Message)
                GetSQL_Insert_SMSTemplate += ", " & .SMSSetupID
                GetSQL_Insert_SMSTemplate += " ) "
            End With
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)

            GetSQL_Insert_SMSTemplate = ""
        End Try

    End Function

    ' SQL Update SMSTemplate
    Public Shared Function GetSQL_Update_SMSTemplate(ByVal typSMSTemplate As cls_SMSTemplate, ByVal typConnection As clsConnectionVars) As String

        ' Every column except ID is overwritten from the object, so the object must be fully
        ' loaded (for example through GetSMSTemplate) before its changes are saved, or other
        ' columns get blanks or zeros.
        GetSQL_Update_SMSTemplate = ""

        Try
            With typSMSTemplate
                GetSQL_Update_SMSTemplate = " UPDATE [SMSTemplate] "
                GetSQL_Update_SMSTemplate += " SET "
                GetSQL_Update_SMSTemplate += "  [TemplateName] = " & typConnection.dbcConnector.Str2SQL(.TemplateName)
                GetSQL_Update_SMSTemplate += ", [TemplateForID] = " & .TemplateForID
                GetSQL_Update_SMSTemplate += ", [ReceiverTelephoneTypeID] = " & .ReceiverTelephoneTypeID
                ' As on insert, the server clock sets LastUpdated and the object's own value is
                ' ignored.
                GetSQL_Update_SMSTemplate += ", [LastUpdated] = getdate() "
                GetSQL_Update_SMSTemplate += ", [LastUserID] = " & .LastUserID
                GetSQL_Update_SMSTemplate += ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                GetSQL_Update_SMSTemplate += ", [CreateByID] = " & .CreateByID
                GetSQL_Update_SMSTemplate += ", [CreateDate] = " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                GetSQL_Update_SMSTemplate += ", [Active] = " & .Active
                GetSQL_Update_SMSTemplate += ", [Message] = " & typConnection.dbcConnector.Str2SQL(.Message)
                GetSQL_Update_SMSTemplate += ", [SMSSetupID] = " & .SMSSetupID
                GetSQL_Update_SMSTemplate += " WHERE "
                ' The row to change is chosen by the object's ID alone; an ID that matches no row
                ' updates nothing.
                GetSQL_Update_SMSTemplate += " [ID] "
                GetSQL_Update_SMSTemplate += " = "
                GetSQL_Update_SMSTemplate &= .ID

            End With
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)

            GetSQL_Update_SMSTemplate = ""
        End Try

    End Function

    ' SQL Delete  SMSTemplate
    Public Shared Function GetSQL_Delete_SMSTemplate(ByVal typSMSTemplate As cls_SMSTemplate, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_SMSTemplate = ""

        Try
            ' Only builds the DELETE text for the object's ID; no method shown here executes it.
            GetSQL_Delete_SMSTemplate = " DELETE [SMSTemplate] "
            GetSQL_Delete_SMSTemplate += " WHERE "
            GetSQL_Delete_SMSTemplate += " [ID] = " & typSMSTemplate.ID
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)

            GetSQL_Delete_SMSTemplate = ""
        End Try
    End Function

    ' SQL Get SMSTemplate
    Public Shared Function GetSQL_SMSTemplate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_SMSTemplate = ""

        Try

            ' The selected column names must match the names Populate_SMSTemplate reads, or that
            ' read throws when it looks up a column.
            GetSQL_SMSTemplate = " SELECT "
            GetSQL_SMSTemplate += "  [ID] "
            GetSQL_SMSTemplate += ", [TemplateName] "
            GetSQL_SMSTemplate += ", [TemplateForID] "
            GetSQL_SMSTemplate += ", [ReceiverTelephoneTypeID] "
            GetSQL_SMSTemplate += ", [LastUpdated] "
            GetSQL_SMSTemplate += ", [LastUserID] "
            GetSQL_SMSTemplate += ", [Note] "
            GetSQL_SMSTemplate += ", [CreateByID] "
            GetSQL_SMSTemplate += ", [CreateDate] "
            GetSQL_SMSTemplate += ", [Active] "
            GetSQL_SMSTemplate += ", [Message] "
            GetSQL_SMSTemplate += ", [SMSSetupID] "
            GetSQL_SMSTemplate += " FROM [SMSTemplate] "
            ' The condition is appended word for word, so it must start with a space and its own
            ' keyword, for example " WHERE [ID] = 42".
            GetSQL_SMSTemplate += sCondition

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)

            GetSQL_SMSTemplate = ""
        End Try

    End Function

    ' Get SMSTemplate for a specific SMSTemplate
    Public Shared Function GetSMSTemplate(ByVal lSMSTemplateID As Long, ByVal typConnection As clsConnectionVars) As cls_SMSTemplate

        GetSMSTemplate = New cls_SMSTemplate

        Try
            ' Resolves to the String overload below. Example: ID 42 becomes the clause " WHERE
            ' [ID] = 42".
            GetSMSTemplate = GetSMSTemplate(" WHERE [ID] = " & lSMSTemplateID, typConnection)
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try
    End Function

    ' Get SMSTemplate
    Public Shared Function GetSMSTemplate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SMSTemplate

        GetSMSTemplate = New cls_SMSTemplate

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SMSTemplate(typConnection, sSearchClause)

            ' Populate_SMSTemplate is called with its default row index, so when the clause
            ' matches several rows only the first comes back, and when it matches none a default
            ' object comes back.
            GetSMSTemplate = Populate_SMSTemplate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try
    End Function

    ' Checks if Code is Already used
    Public Shared Function IsExist_SMSTemplateCode(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        Try
            Dim sSQL As String = ""
            ' Checks whether another template already uses this name. lExceptID leaves out the
            ' record being edited: renaming template 7 passes 7, so its own row does not count as
            ' a clash.
            sSQL = "SELECT TOP 1 ID FROM SMSTemplate WHERE SMSTemplate.TemplateName = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND SMSTemplate.ID <> " & lExceptID
            Dim dtsSMSTemplate As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSMSTemplate)
                ' A failed lookup returns True, so callers treat the name as taken and do not go
                ' ahead.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
            Return True
        End Try
    End Function


    Public Shared Function SMSTemplateExistsForType(ByVal lTemplateForTypeID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            ' True when at least one active template exists for the given TemplateForID, with no
            ' row left out of the check.
            sSQL = "SELECT TOP 1 ID FROM SMSTemplate WHERE SMSTemplate.TemplateForID = " & lTemplateForTypeID & " AND SMSTemplate.Active = " & 1
            Dim dtsSMSTemplate As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSMSTemplate)
                ' As in the name check, a database error counts as "exists".
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
            Return True
        End Try
    End Function

    ' Checks if the Forthe is used
    Public Shared Function IsExist_TemplateFor(ByVal lID As Long, ByVal lTemplateID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        IsExist_TemplateFor = False
        Try
            Dim sSQL As String = ""

            ' Same test as SMSTemplateExistsForType, but it leaves out lTemplateID so a template
            ' can be checked against the other active templates of its kind.
            sSQL = " SELECT top 1 "
            sSQL += "  [ID] "
            sSQL += " FROM [SMSTemplate] "
            sSQL += " WHERE [TemplateForID] = " & lID
            sSQL += " AND [Active] = 1"
            sSQL += " AND [ID] <> " & lTemplateID
            Dim dtsSMSTemplate As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dtsSMSTemplate)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                        Return True
                    Case TrueFalseErrorType.False
                        Return True
                    Case TrueFalseErrorType.True
                        Return False
                End Select
            End With
        Catch err As Exception
            ' An exception falls through to the initial False, unlike the database-error case
            ' above, which returns True.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try
    End Function

    Public Shared Function IsExist_SMSTemplate(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        Dim fReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' Same name check as IsExist_SMSTemplateCode, but it uses the full column list from
            ' GetSQL_SMSTemplate, and here a database error returns False, not True.
            sSQL = GetSQL_SMSTemplate(typConnection, " WHERE [TemplateName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsSMSTemplate As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSMSTemplate)
                ' Here an error counts as "not found"; an exception also ends at fReturn, which is
                ' False.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try

        Return fReturn

    End Function


    Public Shared Function IsExist_SMSTemplate(ByVal eMailType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As Boolean

        Dim fReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim dtsSMSTemplate As DataSet
            ' The mailing/export type is first turned into a TemplateForID through the parameter
            ' lookup for "EXPORT_MAILING_TYPE", taking its NumField1 value.
            Dim lTemplateForID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", eMailType, ReturnTypes.NumField1, False)

            ' Only active templates count, so a type whose templates are all inactive gives False.
            sSQL = GetSQL_SMSTemplate(typConnection, " WHERE [TemplateForID] = " & lTemplateForID & " AND Active = " & 1)
            dtsSMSTemplate = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSMSTemplate)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try

        Return fReturn

    End Function

#End Region

#Region "iGetValue"
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            ' sSearch1 and sSearch2 are not used; the shared helper searches the SMSTemplate table
            ' with TemplateName as both the code and the description column.
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "SMSTemplate", "TemplateName", "TemplateName", False, "", chlHandler, "")
        Catch err As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, vbCritical)
        End Try
        Return False
    End Function
#End Region
End Class


#Region "Structure"

''' <summary>
''' Holds one SMSTemplate row, with a field for each column that GetSQL_SMSTemplate selects; the
''' insert and update builders read these fields straight into SQL. String fields start empty, not
''' Nothing, so a new object can be sent to Str2SQL without being filled in first.
''' </summary>
Public Class cls_SMSTemplate
    Public ID As Long
    Public TemplateName As String = ""
    Public TemplateForID As Long
    Public ReceiverTelephoneTypeID As Long
    Public LastUpdated As Date
    Public LastUserID As Long
    Public Note As String = ""
    Public CreateByID As Long
    Public CreateDate As Date
    ''' <summary>
    ''' A new template is active unless the caller changes it.
    ''' </summary>
    Public Active As YesNoType = YesNoType.Yes
    Public Message As String = ""
    Public SMSSetupID As Long
End Class

#End Region
