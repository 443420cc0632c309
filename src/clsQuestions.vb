' Reads, writes and looks up rows of the TMS_Question table. clsQuestion's shared methods build
' SQL text, run it through the connector in a clsConnectionVars, and copy result rows into
' cls_TMS_Question, a plain holder of fields. A lookup by ID chains to the WHERE-clause overload,
' then to GetSQL_TMS_Question, then to Populate_TMS_Question. Inserts and updates pair a GetSQL_
' builder with a wrapper that executes it. Errors are passed to the connection's handler instead
' of being thrown, so callers get defaults, False or a logging statement.
Option Strict On
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector
Imports DBConnector.CentralHandler
Imports AdvancedTextBox
Imports CommonLibrary

''' <summary>
''' Shared helpers for TMS_Question, plus the instance GetDetails that a search text box calls
''' through iGetDetails.
''' </summary>
Public Class clsQuestion
    Implements iGetDetails

    ''' <summary>
    ''' Copies one row, row lRow of the first table (default 0), into a new cls_TMS_Question. On an
    ''' empty dataset, an error or a failed cast, the caller still gets an object, either defaulted
    ''' or filled only up to the failing column.
    ''' </summary>
    Public Shared Function Populate_TMS_Question(ByVal dtsDataset As DataSet,
                                                      ByVal typConnection As clsConnectionVars,
                                                      Optional ByVal lRow As Long = 0) As cls_TMS_Question

        Dim returnVal As New cls_TMS_Question

        Try
            ' The connector reports emptiness as three states, so an error in the dataset is kept
            ' separate from a query that found nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    '  Not interested if the dataset is empty;  we just won't populate any feedback
                Case TrueFalseErrorType.False
                    ' The Long index is narrowed with CInt because Rows is indexed by Integer. An
                    ' index past the last row throws and lands in the Catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        returnVal.ID = CLng(.Item("ID"))
                        returnVal.Code = .Item("Code").ToString
                        returnVal.Question = .Item("Question").ToString
                        returnVal.ExpectedAnswer = .Item("ExpectedAnswer").ToString
                        returnVal.EnteredByID = CLng(.Item("EnteredByID"))
                        ' The dates are the only columns guarded against DBNull. A null date
                        ' leaves the field at the Date default, but a null in the ID or text
                        ' columns makes the cast throw.
                        If Not IsDBNull(.Item("EnteredDate")) Then returnVal.EnteredDate = CDate(.Item("EnteredDate"))
                        returnVal.LastUpdatedByID = CLng(.Item("LastUpdatedByID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then returnVal.LastUpdated = CDate(.Item("LastUpdated"))
                        ' Active and AnswerRequiredFlag are stored as numbers and cast straight to
                        ' YesNoType, matching the CInt writes in the SQL builders.
                        returnVal.Active = CType(.Item("Active"), YesNoType)
                        returnVal.AnswerRequiredFlag = CType(.Item("AnswerRequiredFlag"), YesNoType)
                        returnVal.IncorrectPrompt = .Item("IncorrectPrompt").ToString
                    End With
            End Select
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        ' With no row, the result keeps ID 0, empty strings, Active = Yes and AnswerRequiredFlag =
        ' No.
        Return returnVal

    End Function

    ''' <summary>
    ''' Builds the UPDATE with GetSQL_Update_TMS_Question and runs it. Returns True only when
    ''' ExecSQL reports success.
    ''' </summary>
    Public Shared Function UpdateTMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sql As String = ""
            '  Get SQL statement
            sql = GetSQL_Update_TMS_Question(typTMS_Question,
                                                 typConnection)

            '  Run the SQL
            bReturnValue = typConnection.dbcConnector.ExecSQL(sql)

            ' A False from ExecSQL is not an exception, so the connector's stored error is fetched
            ' and reported here.
            If Not bReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Same flow as UpdateTMS_Question, but with the INSERT statement. The connector is not asked
    ''' for a new ID, so the object's ID is left unchanged.
    ''' </summary>
    Public Shared Function InsertTMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sql As String = ""
            '  Get SQL statement
            sql = GetSQL_Insert_TMS_Question(typTMS_Question,
                                                 typConnection)

            '  Run the SQL
            bReturnValue = typConnection.dbcConnector.ExecSQL(sql)

            If Not bReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Builds an INSERT from the object's fields. ID is not in the column list, so any ID the
    ''' caller set is ignored. Text values go through Str2SQL, and numbers and flags are written as
    ''' bare literals.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                                                           ByVal typConnection As clsConnectionVars) As String
        Dim sql As String = ""

        Try
            With typTMS_Question
                sql = " INSERT INTO [TMS_Question] "
                sql += " ( "
                sql += "  [Code] "
                sql += ", [Question] "
                sql += ", [ExpectedAnswer] "
                sql += ", [EnteredByID] "
                sql += ", [EnteredDate] "
                sql += ", [LastUpdatedByID] "
                sql += ", [LastUpdated] "
                sql += ", [Active] "
                sql += ", [AnswerRequiredFlag] "
                sql += ", [IncorrectPrompt] "
                sql += " ) "
                sql += " VALUES "
                sql += " ( "
                sql += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sql += ", " & typConnection.dbcConnector.Str2SQL(.Question)
                sql += ", " & typConnection.dbcConnector.Str2SQL(.ExpectedAnswer)
                sql += ", " & CStr(.EnteredByID)
                ' Both date columns take the server's GetDate() instead of the object's
                ' EnteredDate and LastUpdated, so those fields have no effect on an insert.
                sql += ", GetDate()"
                sql += ", " & CStr(.LastUpdatedByID)
                sql += ", getdate() "
                sql += ", " & CInt(.Active)
                sql += ", " & CInt(.AnswerRequiredFlag)
                sql += ", " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
                sql += " ) "
            End With
        Catch Excep As Exception
            ' If building the statement fails, this logging call is returned in place of the
            ' INSERT, so the wrapper runs it instead of a partial statement.
            sql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sql

    End Function

    ''' <summary>
    ''' Builds an UPDATE that targets one row by ID. EnteredByID and EnteredDate are not in the SET
    ''' list, so the entry details stay as first inserted.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                                                           ByVal typConnection As clsConnectionVars) As String
        Dim sql As String = ""
        Try
            With typTMS_Question
                sql = " UPDATE [TMS_Question] "
                sql += " SET "
                sql += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sql += ", [Question] = " & typConnection.dbcConnector.Str2SQL(.Question)
                sql += ", [ExpectedAnswer] = " & typConnection.dbcConnector.Str2SQL(.ExpectedAnswer)
                ' LastUpdated is again set by the server clock, while the caller supplies
                ' LastUpdatedByID.
                sql += ", [LastUpdatedByID] = " & CStr(.LastUpdatedByID)
                sql += ", [LastUpdated] = getdate() "
                sql += ", [Active] = " & CInt(.Active)
                sql += ", [AnswerRequiredFlag] = " & CInt(.AnswerRequiredFlag)
                sql += ", [IncorrectPrompt] = " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
                ' For example, ID 42 ends the statement with WHERE [ID] = 42. An object whose ID
                ' was never loaded keeps ID 0 and updates only a row whose ID is 0.
                sql += " WHERE "
                sql += " [ID] "
                sql += " = "
                sql += CStr(.ID)
            End With
        Catch Excep As Exception
            sql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sql

    End Function

    ''' <summary>
    ''' Returns the shared SELECT of every column, which Populate_TMS_Question reads by name.
    ''' sCondition is appended verbatim, so it must start with its own keyword and a leading space.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Question(ByVal sCondition As String,
                                                    ByVal typConnection As clsConnectionVars) As String
        Dim sql As String = ""

        Try
            sql = " SELECT "
            sql += "  [ID] "
            sql += ", [Code] "
            sql += ", [Question] "
            sql += ", [ExpectedAnswer] "
            sql += ", [EnteredByID] "
            sql += ", [EnteredDate] "
            sql += ", [LastUpdatedByID] "
            sql += ", [LastUpdated] "
            sql += ", [Active] "
            sql += ", [AnswerRequiredFlag] "
            sql += ", [IncorrectPrompt] "
            sql += " FROM [TMS_Question] "
            sql += sCondition 'can be empty string or WHERE clause
        Catch Excep As Exception
            sql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sql

    End Function

    ''' <summary>
    ''' Looks up by ID, e.g. 42 becomes " WHERE [ID] = 42" and goes to the string overload. A
    ''' missing ID comes back as a default object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_Question(ByVal lTMS_QuestionID As Long,
                                           ByVal typConnection As clsConnectionVars) As cls_TMS_Question

        Dim returnVal As New cls_TMS_Question

        Try
            returnVal = GetTMS_Question(" WHERE [ID] = " & CStr(lTMS_QuestionID), typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return returnVal

    End Function

    ''' <summary>
    ''' Runs the SELECT and fills the object from the first matching row only. Any further rows the
    ''' clause matches are ignored.
    ''' </summary>
    Public Shared Function GetTMS_Question(ByVal sSearchClause As String,
                                           ByVal typConnection As clsConnectionVars) As cls_TMS_Question
        Dim returnVal As New cls_TMS_Question
        Try
            Dim sSQL As String = ""
            '  Get the SQL statement
            sSQL = GetSQL_TMS_Question(sSearchClause,
                                            typConnection)
            '  Populate the class from the dataset
            returnVal = Populate_TMS_Question(typConnection.dbcConnector.GetDataSet(sSQL),
                                             typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return returnVal
    End Function

    ''' <summary>
    ''' Checks whether another row already uses sCode. lExceptID leaves out the row being edited;
    ''' for example, editing ID 7 with its own code finds nothing.
    ''' </summary>
    Public Shared Function IsExist_TMS_Question(ByVal sCode As String,
                                                    ByVal lExceptID As Long,
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sFROM As String = ""
            sFROM = "SELECT TOP 1 ID FROM TMS_Question WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            ' A new record would pass 0 here, so every row with the code counts.
            sFROM &= " AND ID <> " & CStr(lExceptID)

            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sFROM)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return True 'record found
                Case TrueFalseErrorType.True
                    Return False 'no records found
            End Select
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an error or exception, so a failed check answers True, the same as
        ' finding a duplicate.
        Return True
    End Function

    ''' <summary>
    ''' Resolves the search box's entry to one question. On success, lID, sCode and sDescription
    ''' (taken from the Question text) are overwritten through ByRef; on failure they are left
    ''' untouched.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' TOP 2 is enough to tell one match from several without fetching every match.
            sSQL &= " SELECT TOP 2"
            sSQL &= "  [TMS_Question].[ID] "
            sSQL &= ", [TMS_Question].[Code] "
            sSQL &= ", [TMS_Question].[Question] "
            sSQL &= " FROM [TMS_Question] "

            ' A search by ID does not filter on Active, so an inactive question can still be
            ' resolved by its ID.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [TMS_Question].[ID] = " & CStr(lID)
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case Else
                End Select
                ' Searches by code match only active questions.
                sSQL &= " AND Active = " & YesNoType.Yes
            End If

            Dim dtsTMS_Question As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsTMS_Question)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Several matches count as a failure, so the box is filled only when exactly
                    ' one question matches.
                    If dtsTMS_Question.Tables(0).Rows.Count > 1 Then
                        '  We've found more than one record; don't populate the search box
                        Return False
                    Else
                        sCode = dtsTMS_Question.Tables(0).Rows(0).Item("Code").ToString
                        sDescription = dtsTMS_Question.Tables(0).Rows(0).Item("Question").ToString
                        lID = CLng(dtsTMS_Question.Tables(0).Rows(0).Item("ID"))
                        '  Return true only when there is a Reference
                        Return True
                    End If
            End Select
        Catch Excep As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
End Class

''' <summary>
''' A field holder for one TMS_Question row, filled by Populate_TMS_Question and read by the SQL
''' builders.
''' </summary>
Public Class cls_TMS_Question

    Public ID As Long
    Public Code As String = ""
    Public Question As String = ""
    Public ExpectedAnswer As String = ""
    Public EnteredByID As Long
    ''' <summary>
    ''' EnteredDate and LastUpdated are set only when reading. Inserts and updates use the server
    ''' time instead.
    ''' </summary>
    Public EnteredDate As Date
    Public LastUpdatedByID As Long
    Public LastUpdated As Date
    ''' <summary>
    ''' A new question defaults to active, with no answer required.
    ''' </summary>
    Public Active As YesNoType = YesNoType.Yes
    Public AnswerRequiredFlag As YesNoType = YesNoType.No
    Public IncorrectPrompt As String = ""
End Class
