''' <summary>
''' Decides which identifying fields a question-and-answer record must or may carry for each
''' reference type, and moves those records between cls_FML_QAAnswer objects and the FML_QAAnswer
''' table. Reads run GetFML_QAAnswer, which asks GetSQL_FML_QAAnswer for a SELECT built around a
''' caller's clause, fetches a dataset and hands it to Populate_FML_QAAnswer to copy one row into a
''' new object. Writes build INSERT or UPDATE text with the GetSQL_ functions, run it through the
''' connection's ExecSQL, and on success write entries to a user update log keyed on the record's
''' id. Every method traps its own exceptions and reports them through the connection's error
''' handler, then returns whatever it had built so far rather than throwing. The only state shared
''' between calls is the connection object passed into each one.
''' </summary>
Public Class clsFMLQAAnswer

    ''' <summary>
    ''' One flag set per reference type: each field has a Required and an Allowed flag, and any flag
    ''' a case does not set stays at Boolean's default of False, so such a field is neither allowed
    ''' nor required.
    ''' </summary>
    Public Class CriteriaRequired
        Public WarehouseIDRequired As Boolean
        Public WarehouseIDAllowed As Boolean
        Public WorkCentreIDRequired As Boolean
        Public WorkCentreIDAllowed As Boolean
        Public ShiftIDRequired As Boolean
        Public ShiftIDAllowed As Boolean
        Public BatchCardIDRequired As Boolean
        Public BatchCardIDAllowed As Boolean
        Public ProductIDRequired As Boolean
        Public ProductIDAllowed As Boolean
        Public EquipmentIDRequired As Boolean
        Public EquipmentIDAllowed As Boolean
        Public PositiveReleaseHeaderIDRequired As Boolean
        Public PositiveReleaseHeaderIDAllowed As Boolean
        ''' <summary>
        ''' Set only by the ProductBatchIssue, EquipmentProductionTests, DownTime and
        ''' PositiveRelease cases; every other type leaves it False.
        ''' </summary>
        Public DateRequiresTimeAlso As Boolean
        Public CanSpawnQuestions As Boolean
        Public AnswerIndexUsed As Boolean
    End Class


    ''' <summary>
    ''' Reads ReferenceType from the answer and defers to the Long overload, which handles its own
    ''' errors, so this catch only sees failures reading the argument; if that happens the result
    ''' stays Nothing instead of a default flag set.
    ''' </summary>
    Public Shared Function GetRequiredCriteria(ByVal typFMLAnswer As cls_FML_QAAnswer, ByVal typConnection As clsConnectionVars) As CriteriaRequired
        Dim typCritRequired As CriteriaRequired = Nothing
        Try
            typCritRequired = clsFMLQAAnswer.GetRequiredCriteria(typFMLAnswer.ReferenceType, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return typCritRequired
    End Function

    ''' <summary>
    ''' The Long is cast to eQA_ReferenceType and matched case by case; a value with no case throws,
    ''' is reported, and the caller still receives an object holding only the two defaults set
    ''' below, with every ID flag False. For example, a reference type of Product sets just
    ''' CanSpawnQuestions to False, so no ID is allowed or required for it.
    ''' </summary>
    Public Shared Function GetRequiredCriteria(ByVal lReferenceType As Long, ByVal typConnection As clsConnectionVars) As CriteriaRequired
        Dim typCritRequired As New clsFMLQAAnswer.CriteriaRequired
        Try
            ' Defaults are set before the Select so each case only has to override what differs;
            ' only Product, ProductIntervalReadings and WorkCentreIntervalChecks turn spawning
            ' off, and only DownTime and PositiveRelease turn the answer index on.
            typCritRequired.CanSpawnQuestions = True
            typCritRequired.AnswerIndexUsed = False

            Select Case CType(lReferenceType, eQA_ReferenceType)
                ' Invalid allows six IDs but requires none, and it leaves PositiveReleaseHeaderID
                ' disallowed.
                Case eQA_ReferenceType.Invalid
                    typCritRequired.ProductIDAllowed = True
                    typCritRequired.BatchCardIDAllowed = True
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WarehouseIDAllowed = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.EquipmentIDAllowed = True

                Case eQA_ReferenceType.Product
                    typCritRequired.CanSpawnQuestions = False

                ' Start and finish share one rule set: product, batch card, work centre and shift
                ' all required.
                Case eQA_ReferenceType.BatchCardStart, eQA_ReferenceType.BatchCardFinish
                    typCritRequired.ProductIDAllowed = True
                    typCritRequired.ProductIDRequired = True
                    typCritRequired.BatchCardIDRequired = True
                    typCritRequired.BatchCardIDAllowed = True
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = True
                    ' These explicit False assignments repeat the default value, so deleting them
                    ' would not change the result.
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False

                Case eQA_ReferenceType.WorkCentreShiftStart, eQA_ReferenceType.WorkCentreShiftFinish
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = True
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False

                ' Same as the batch card rules except that the batch card ID is neither allowed
                ' nor required here.
                Case eQA_ReferenceType.ProductShiftStart, eQA_ReferenceType.ProductShiftFinish
                    typCritRequired.ProductIDAllowed = True
                    typCritRequired.ProductIDRequired = True
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = True
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False

                ' The batch card rules plus DateRequiresTimeAlso, so the answer date for this type
                ' carries a time as well.
                Case eQA_ReferenceType.ProductBatchIssue
                    typCritRequired.ProductIDAllowed = True
                    typCritRequired.ProductIDRequired = True
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = True
                    typCritRequired.BatchCardIDAllowed = True
                    typCritRequired.BatchCardIDRequired = True
                    typCritRequired.DateRequiresTimeAlso = True
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False

                ' Equipment is the only required ID; work centre and shift may be supplied but are
                ' optional, and product and batch card stay disallowed.
                Case eQA_ReferenceType.EquipmentProductionTests
                    typCritRequired.EquipmentIDAllowed = True
                    typCritRequired.EquipmentIDRequired = True

                    'Let's leave these off for now, MAYBE use
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = False
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = False

                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False

                    typCritRequired.DateRequiresTimeAlso = True

                Case eQA_ReferenceType.ProductIntervalReadings
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = True
                    typCritRequired.BatchCardIDAllowed = True
                    typCritRequired.BatchCardIDRequired = True
                    typCritRequired.ProductIDAllowed = True
                    typCritRequired.ProductIDRequired = True
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False
                    typCritRequired.CanSpawnQuestions = False

                ' Batch card is explicitly disallowed here, and product is never set, so it is
                ' also neither allowed nor required.
                Case eQA_ReferenceType.WorkCentreIntervalChecks
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = True
                    typCritRequired.BatchCardIDAllowed = False
                    typCritRequired.BatchCardIDRequired = False
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False
                    typCritRequired.CanSpawnQuestions = False

                ' Down time requires work centre and shift, needs a time on the date, and is one
                ' of the two types that use the answer index.
                Case eQA_ReferenceType.DownTime
                    typCritRequired.WorkCentreIDAllowed = True
                    typCritRequired.WorkCentreIDRequired = True
                    typCritRequired.ShiftIDAllowed = True
                    typCritRequired.ShiftIDRequired = True
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False
                    typCritRequired.DateRequiresTimeAlso = True
                    typCritRequired.CanSpawnQuestions = True
                    typCritRequired.AnswerIndexUsed = True

                ' Positive release is the only type that allows and requires
                ' PositiveReleaseHeaderID; product may be given but is optional, and work centre
                ' and shift are not allowed.
                Case eQA_ReferenceType.PositiveRelease
                    typCritRequired.ProductIDAllowed = True
                    typCritRequired.ProductIDRequired = False
                    typCritRequired.WarehouseIDAllowed = False
                    typCritRequired.WarehouseIDRequired = False
                    typCritRequired.PositiveReleaseHeaderIDAllowed = True
                    typCritRequired.PositiveReleaseHeaderIDRequired = True
                    typCritRequired.DateRequiresTimeAlso = True
                    typCritRequired.CanSpawnQuestions = True
                    typCritRequired.AnswerIndexUsed = True

                Case Else
                    ' Throwing sends control to the catch below, which reports the unhandled type;
                    ' the partly filled object is still returned.
                    Throw New Exception("eQA_ReferenceType not handled!")

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return typCritRequired
    End Function

    ''' <summary>
    ''' Copies row lRow (default the first) of the dataset's first table into a new object.
    ''' DatasetIsEmpty gives three outcomes: Error is reported, False fills the object, and the
    ''' remaining outcome matches no case, so an untouched new object comes back. A row index
    ''' outside the table throws and is caught, again returning the object with whatever fields were
    ''' set before the failure.
    ''' </summary>
    Public Shared Function Populate_FML_QAAnswer(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_QAAnswer
        Dim typFML_QAAnswer As New cls_FML_QAAnswer
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Val over ToString turns a NULL column into 0, because DBNull's text is
                        ' empty and Val of an empty string is 0; a value of "12" becomes 12.
                        typFML_QAAnswer.id = Val(.Item("ID").ToString)
                        typFML_QAAnswer.WarehouseID = Val(.Item("WarehouseID").ToString)
                        typFML_QAAnswer.WorkCentreID = Val(.Item("WorkCentreID").ToString)
                        typFML_QAAnswer.ShiftID = Val(.Item("ShiftID").ToString)
                        ' Dates are guarded because a DBNull cannot be assigned to a date field; a
                        ' NULL column leaves the object's date at its initial value.
                        If Not IsDBNull(.Item("AnswerDate")) Then
                            typFML_QAAnswer.answerdate = .Item("AnswerDate")
                        End If
                        typFML_QAAnswer.BatchCardID = Val(.Item("BatchCardID").ToString)
                        typFML_QAAnswer.ProductID = Val(.Item("ProductID").ToString)
                        typFML_QAAnswer.EquipmentID = Val(.Item("EquipmentID").ToString)
                        typFML_QAAnswer.PositiveReleaseHeaderID = Val(.Item("PositiveReleaseHeaderID").ToString)
                        typFML_QAAnswer.referencetype = Val(.Item("ReferenceType").ToString)
                        typFML_QAAnswer.questionsetid = .Item("QuestionSetID")
                        typFML_QAAnswer.answerindex = Val(.Item("AnswerIndex").ToString)

                        ' Read through Val like the IDs, then cast to DBConnector.YesNoType, so a
                        ' NULL column becomes the enum member whose value is 0.
                        typFML_QAAnswer.AllAnswersAcceptable = CType(Val(.Item("AllAnswersAcceptable").ToString), DBConnector.YesNoType)

                        typFML_QAAnswer.EnteredByID = Val(.Item("EnteredByID").ToString)
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typFML_QAAnswer.entereddate = .Item("EnteredDate")
                        End If

                        typFML_QAAnswer.LastUpdatedByID = Val(.Item("LastUpdatedByID").ToString)
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFML_QAAnswer.lastupdated = .Item("LastUpdated")
                        End If

                        typFML_QAAnswer.SupervisorSignID = Val(.Item("SupervisorSignID").ToString)
                        If Not IsDBNull(.Item("SupervisorSignDate")) Then
                            typFML_QAAnswer.supervisorsigndate = .Item("SupervisorSignDate")
                        End If

                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return typFML_QAAnswer
    End Function

    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_FML_QAAnswer and, only if ExecSQL reports success,
    ''' logs the save against the record id. The Boolean returned is the log stamp's result, so a
    ''' successful update whose stamp fails still returns False.
    ''' </summary>
    Public Shared Function UpdateFML_QAAnswer(ByVal typFML_QAAnswer As cls_FML_QAAnswer, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCheck As Boolean = False
        Try
            Dim strSQL As String = ""

            strSQL = clsFMLQAAnswer.GetSQL_Update_FML_QAAnswer(typFML_QAAnswer, typConnection)

            bCheck = typConnection.dbcConnector.ExecSQL(strSQL)

            ' A signed record is logged as a supervisor save with the signer's id; any other save
            ' is logged as a plain update.
            If bCheck Then

                Dim typUserUpdateLog As New DBStructure.clsUserUpdateLog(DBStructure.eUserUpdateReferenceType.FML_QA_AnswersHeader, typConnection)

                'Stamp the last update
                If typFML_QAAnswer.SupervisorSignID > 0 Then
                    bCheck = typUserUpdateLog.StampUserUpdate(eUserUpdateType.SupervisorSaved, typFML_QAAnswer.id, 0, typFML_QAAnswer.SupervisorSignID)
                Else
                    bCheck = typUserUpdateLog.StampUserUpdate(eUserUpdateType.UpdateSaved, typFML_QAAnswer.id)
                End If
            Else
                ' ExecSQL failed, so the connector's stored exception is reported and False is
                ' returned without writing any log entry.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return bCheck
    End Function

    ''' <summary>
    ''' Runs the INSERT and, on success, copies the new identity onto the passed object before
    ''' logging, since both log entries are keyed on that id. A Created entry is always written; a
    ''' SupervisorSaved entry follows when the record is signed, and the returned Boolean is the
    ''' result of whichever stamp ran last.
    ''' </summary>
    Public Shared Function InsertFML_QAAnswer(ByVal typFML_QAAnswer As cls_FML_QAAnswer, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCheck As Boolean = False
        Try
            Dim strSQL As String = ""

            strSQL = clsFMLQAAnswer.GetSQL_Insert_FML_QAAnswer(typFML_QAAnswer, typConnection)

            bCheck = typConnection.dbcConnector.ExecSQL(strSQL)

            If bCheck Then
                ' Read immediately after the insert so the caller's object ends up holding the id
                ' of the row just created.
                typFML_QAAnswer.id = typConnection.dbcConnector.Identity

                Dim typUserUpdateLog As New DBStructure.clsUserUpdateLog(DBStructure.eUserUpdateReferenceType.FML_QA_AnswersHeader, typConnection)

                'Stamp the last update
                bCheck = typUserUpdateLog.StampUserUpdate(eUserUpdateType.Created, typFML_QAAnswer.id)
                If typFML_QAAnswer.SupervisorSignID > 0 Then
                    bCheck = typUserUpdateLog.StampUserUpdate(eUserUpdateType.SupervisorSaved, typFML_QAAnswer.id, 0, typFML_QAAnswer.SupervisorSignID)
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return bCheck
    End Function

    ''' <summary>
    ''' Builds the INSERT as plain text: 18 column names and 18 values appended in the same order,
    ''' so adding or moving a column means editing both lists together. Numeric fields are
    ''' concatenated as they are, the answer date goes through Date2SQL, and the entered and
    ''' last-updated dates come from the server's GETDATE() instead of the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_QAAnswer(ByVal typFML_QAAnswer As cls_FML_QAAnswer, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFML_QAAnswer
                strSQL = " INSERT INTO [FML_QAAnswer] "
                strSQL &= " ( "
                strSQL &= "  [WarehouseID] "
                strSQL &= ", [WorkCentreID] "
                strSQL &= ", [ShiftID] "
                strSQL &= ", [AnswerDate] "
                strSQL &= ", [BatchCardID] "
                strSQL &= ", [ProductID] "
                strSQL &= ", [EquipmentID] "
                strSQL &= ", [PositiveReleaseHeaderID] "
                strSQL &= ", [ReferenceType] "
                strSQL &= ", [QuestionSetID] "
                strSQL &= ", [AnswerIndex] "
                strSQL &= ", [AllAnswersAcceptable] "
                strSQL &= ", [EnteredByID] "
                strSQL &= ", [EnteredDate] "
                strSQL &= ", [LastUpdatedByID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [SupervisorSignID] "
                strSQL &= ", [SupervisorSignDate] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .WarehouseID
                strSQL &= ", " & .WorkCentreID
                strSQL &= ", " & .shiftid
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.answerdate)
                strSQL &= ", " & .BatchCardID
                strSQL &= ", " & .productid
                strSQL &= ", " & .EquipmentID
                strSQL &= ", " & .positivereleaseheaderid
                strSQL &= ", " & .referencetype
                strSQL &= ", " & .questionsetid
                strSQL &= ", " & .answerindex
                ' Values are written unquoted, so each of these fields must produce plain numeric
                ' text when concatenated.
                strSQL &= ", " & .AllAnswersAcceptable
                strSQL &= ", " & .enteredbyid
                strSQL &= ", " & "GETDATE() "
                strSQL &= ", " & .LastUpdatedByID
                strSQL &= ", " & "GETDATE() "

                ' The signer id is written either way, 0 when unsigned, while the sign date is
                ' server time only for a signed record and NULL otherwise.
                strSQL &= ", " & .SupervisorSignID
                If .SupervisorSignID > 0 Then
                    strSQL &= ", " & "GETDATE() "
                Else : strSQL &= ", " & "NULL "
                End If

                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that runs the LogCriticalError procedure with
            ' this method's name, so ExecSQL runs that instead of a half-built INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column from the object, EnteredDate included, and sets
    ''' LastUpdated to server time. The supervisor columns are only written when SupervisorSignID is
    ''' above 0, so saving an unsigned object keeps any signature already stored, and each signed
    ''' save moves SupervisorSignDate to the current server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_QAAnswer(ByVal typFML_QAAnswer As cls_FML_QAAnswer, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFML_QAAnswer
                strSQL = " UPDATE [FML_QAAnswer] "
                strSQL &= " SET "
                strSQL &= "  [WarehouseID] = " & .WarehouseID
                strSQL &= ", [WorkCentreID] = " & .WorkCentreID
                strSQL &= ", [ShiftID] = " & .shiftid
                strSQL &= ", [AnswerDate] = " & typConnection.dbcConnector.Date2SQL(.answerdate)
                strSQL &= ", [BatchCardID] = " & .BatchCardID
                strSQL &= ", [ProductID] = " & .ProductID
                strSQL &= ", [EquipmentID] = " & .EquipmentID
                strSQL &= ", [PositiveReleaseHeaderID] = " & .PositiveReleaseHeaderID
                strSQL &= ", [ReferenceType] = " & .referencetype
                strSQL &= ", [QuestionSetID] = " & .questionsetid
                strSQL &= ", [AnswerIndex] = " & .answerindex
                strSQL &= ", [AllAnswersAcceptable] = " & .AllAnswersAcceptable
                strSQL &= ", [EnteredByID] = " & .EnteredByID
                strSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strSQL &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                strSQL &= ", [LastUpdated] = " & "GETDATE() "

                If .SupervisorSignID > 0 Then
                    strSQL &= ", [SupervisorSignID] = " & .SupervisorSignID
                    strSQL &= ", [SupervisorSignDate] = " & "GETDATE() "
                End If

                ' The row is chosen only by the object's id, appended as a bare number; an id
                ' matching no row makes the statement change nothing.
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .id
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: a logging statement replaces the UPDATE so the
            ' caller still has something executable.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text; nothing is executed here, so the caller must run it through the
    ''' connector.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_QAAnswer(ByVal typFML_QAAnswer As cls_FML_QAAnswer, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            'the ID of the row should be set, then call this function to get the SQL.
            strSQL = " DELETE [FML_QAAnswer] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typFML_QAAnswer.id
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Lists every column that Populate_FML_QAAnswer reads by name, so removing one here makes
    ''' population throw for that column. sCondition is appended straight after the table name, so
    ''' it needs its own leading space and keyword, as in " WHERE [ID] = 5"; when it is empty the
    ''' query returns every row.
    ''' </summary>
    Public Shared Function GetSQL_FML_QAAnswer(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [WorkCentreID] "
            strSQL &= ", [ShiftID] "
            strSQL &= ", [AnswerDate] "
            strSQL &= ", [BatchCardID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [EquipmentID] "
            strSQL &= ", [PositiveReleaseHeaderID] "
            strSQL &= ", [ReferenceType] "
            strSQL &= ", [QuestionSetID] "
            strSQL &= ", [AnswerIndex] "
            strSQL &= ", [AllAnswersAcceptable] "
            strSQL &= ", [EnteredByID] "
            strSQL &= ", [EnteredDate] "
            strSQL &= ", [LastUpdatedByID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [SupervisorSignID] "
            strSQL &= ", [SupervisorSignDate] "
            strSQL &= " FROM [FML_QAAnswer] "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Wraps the id in a WHERE clause and defers to the clause overload; for id 42 the condition
    ''' becomes " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetFML_QAAnswer(ByVal lFML_QAAnswerID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_QAAnswer
        Dim typFML_QAAnswer As New cls_FML_QAAnswer
        Try
            typFML_QAAnswer = GetFML_QAAnswer(" WHERE [ID] = " & lFML_QAAnswerID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return typFML_QAAnswer
    End Function

    ''' <summary>
    ''' Only the first returned row is used; when the clause matches several rows, which one comes
    ''' first depends on the server, since no ORDER BY is added.
    ''' </summary>
    Public Shared Function GetFML_QAAnswer(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_QAAnswer
        Dim typFML_QAAnswer As New cls_FML_QAAnswer
        Try

            Dim strSQL As String = ""
            strSQL = clsFMLQAAnswer.GetSQL_FML_QAAnswer(typConnection, sSearchClause)

            ' The dataset goes straight into Populate_FML_QAAnswer, which decides what an empty or
            ' failed result turns into.
            typFML_QAAnswer = clsFMLQAAnswer.Populate_FML_QAAnswer(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End Try
        Return typFML_QAAnswer
    End Function

End Class
