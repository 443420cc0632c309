''' <summary>
''' Maps rows of the TMS_QAAnswerLine table to and from cls_TMS_QAAnswerLine objects through the
''' connector held in clsConnectionVars. Reads build a SELECT with GetSQL_TMS_QAAnswerLine, run it
''' through GetDataSet and hand each row to Populate_TMS_QAAnswerLine. Writes build INSERT or UPDATE
''' text from an object's fields and run it with ExecSQL; a successful insert copies the connector's
''' Identity back into the object's ID. Every method catches its own exceptions and reports them
''' through chlHandler.Err_Handler, so callers see a default object, a partial list, an empty string
''' or False rather than an exception.
''' </summary>
Public Class clsTMSQAAnswerLine
    
    ''' <summary>
    ''' Copies row lRow of the first table into a new object. If DatasetIsEmpty reports True,
    ''' neither branch runs and a default object comes back. Val(.ToString) turns a DBNull into 0,
    ''' because DBNull.ToString is "", and keeps only a leading number, so "12abc" becomes 12.
    ''' QuestionSetLineID, QuestionID and AnswerType are assigned without Val. A DBNull in any of
    ''' them throws, and the Catch then returns the object with only the fields set before it.
    ''' </summary>
    Public Shared Function Populate_TMS_QAAnswerLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_QAAnswerLine
        Dim typTMS_QAAnswerLine As New cls_TMS_QAAnswerLine
        
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_QAAnswerLine.ID = Val(.Item("ID").ToString)
                        typTMS_QAAnswerLine.QAAnswerID = Val(.Item("QAAnswerID").ToString)
                        typTMS_QAAnswerLine.QuestionSetLineID = (.Item("QuestionSetLineID"))
                        typTMS_QAAnswerLine.QuestionSetLineNo = Val(.Item("QuestionSetLineNo").ToString)
                        typTMS_QAAnswerLine.SpawnedFromQuestionID = Val(.Item("SpawnedFromQuestionID").ToString)
                        typTMS_QAAnswerLine.QuestionID = (.Item("QuestionID"))
                        typTMS_QAAnswerLine.Question = .Item("Question").ToString
                        typTMS_QAAnswerLine.AnswerType = (.Item("AnswerType"))
                        typTMS_QAAnswerLine.AnswerText = .Item("AnswerText").ToString
                        typTMS_QAAnswerLine.AnswerNumber = Val(.Item("AnswerNumber").ToString)
                        typTMS_QAAnswerLine.DisplayOrder = Val(.Item("DisplayOrder").ToString)
                        typTMS_QAAnswerLine.EnteredByID = Val(.Item("EnteredByID").ToString)
                        ' A null date leaves the object's own default in place instead of throwing
                        ' on the cast.
                        If Not IsDBNull(.Item("EnteredDate")) Then typTMS_QAAnswerLine.EnteredDate = (.Item("EnteredDate"))
                        typTMS_QAAnswerLine.LastUpdatedByID = Val(.Item("LastUpdatedByID").ToString)
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_QAAnswerLine.LastUpdated = (.Item("LastUpdated"))
                        ' The SELECT built here has no IsChanged column, so rows loaded through
                        ' GetTMS_QAAnswerLine(s) leave _IsChanged unchanged. Only a dataset built
                        ' elsewhere with that column sets it.
                        If dtsDataset.Tables(0).Columns.Contains("IsChanged") Then
                           typTMS_QAAnswerLine._IsChanged = Val(.Item("IsChanged").ToString)
                        End If
                    End With
                ' The Error case reports the connector's stored exception. It still returns the
                ' default object, so a caller cannot tell a failed read from an empty one by the
                ' result alone.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QAAnswerLine
    End Function

    ''' <summary>
    ''' When dtUpdated has no value, the object's own LastUpdated is written back unchanged. The
    ''' chosen date goes only into the SQL, and the object's LastUpdated field is not updated to
    ''' match it.
    ''' </summary>
    Public Shared Function UpdateTMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As cls_TMS_QAAnswerLine, ByVal dtUpdated As Date?, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String
            sSQL = ""
            ' An empty Question makes the builder return "". The result of ExecSQL on that text
            ' then decides the return value.
            sSQL = GetSQL_Update_TMS_QAAnswerLine(typTMS_QAAnswerLine, If(dtUpdated.HasValue, dtUpdated.Value, typTMS_QAAnswerLine.LastUpdated), typConnection)
            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not blnReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' The row's ID is not sent. The database assigns it, and on success it is read back from the
    ''' connector's Identity into the passed object, so the caller's object can be used for a later
    ''' update by ID.
    ''' </summary>
    Public Shared Function InsertTMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As cls_TMS_QAAnswerLine, ByVal typConnection As clsConnectionVars, Optional ByVal eUpdateType As eUserUpdateType = eUserUpdateType.Created) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = GetSQL_Insert_TMS_QAAnswerLine(typTMS_QAAnswerLine, typConnection)
            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If blnReturn Then
                typTMS_QAAnswerLine.ID = typConnection.dbcConnector.Identity
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' sSearchClause is appended right after " WHERE ", so it must be a bare condition such as
    ''' "[QAAnswerID] = 7" without the WHERE keyword. This is unlike GetSQL_TMS_QAAnswerLine, whose
    ''' condition must bring its own WHERE.
    ''' </summary>
    Public Shared Function DeleteTMS_QAAnswerLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = " DELETE [TMS_QAAnswerLine] "
            sSQL = sSQL & " WHERE " & sSearchClause
            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not blnReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' The column list and the VALUES list are built in the same order and must stay paired; adding
    ''' a field means adding it at the same position in both. Numeric fields are concatenated as
    ''' they are, while text goes through Str2SQL and dates through Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As cls_TMS_QAAnswerLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_QAAnswerLine
                ' A blank Question is rejected before any text is built, and "" is returned after
                ' the error is reported.
                If .Question = "" Then
                    typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Question] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [TMS_QAAnswerLine] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [QAAnswerID] "
                sSQL = sSQL & ", [QuestionSetLineID] "
                sSQL = sSQL & ", [QuestionSetLineNo] "
                sSQL = sSQL & ", [SpawnedFromQuestionID] "
                sSQL = sSQL & ", [QuestionID] "
                sSQL = sSQL & ", [Question] "
                sSQL = sSQL & ", [AnswerType] "
                sSQL = sSQL & ", [AnswerText] "
                sSQL = sSQL & ", [AnswerNumber] "
                sSQL = sSQL & ", [DisplayOrder] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [EnteredDate] "
                sSQL = sSQL & ", [LastUpdatedByID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .QAAnswerID
                sSQL = sSQL & ", " & .QuestionSetLineID
                sSQL = sSQL & ", " & .QuestionSetLineNo
                sSQL = sSQL & ", " & .SpawnedFromQuestionID
                sSQL = sSQL & ", " & .QuestionID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Question)
                sSQL = sSQL & ", " & .AnswerType
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.AnswerText)
                sSQL = sSQL & ", " & .AnswerNumber
                sSQL = sSQL & ", " & .DisplayOrder
                sSQL = sSQL & ", " & .EnteredByID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL = sSQL & ", " & .LastUpdatedByID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller gets a call to LogCriticalError naming this method in
            ' place of the insert. Executing the result therefore still logs instead of running
            ' partial SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' dtUpdated, not the object's LastUpdated, fills the LastUpdated column. For example, with ID
    ''' 42 the text ends in " WHERE  [ID]  = 42", and only that row is touched.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As cls_TMS_QAAnswerLine, ByVal dtUpdated As Date, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_QAAnswerLine
                ' Same blank-Question guard as the insert builder: it reports the error and
                ' returns "".
                If .Question = "" Then
                    typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Question] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [TMS_QAAnswerLine] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [QAAnswerID] = " & .QAAnswerID
                sSQL = sSQL & ", [QuestionSetLineID] = " & .QuestionSetLineID
                sSQL = sSQL & ", [QuestionSetLineNo] = " & .QuestionSetLineNo
                sSQL = sSQL & ", [SpawnedFromQuestionID] = " & .SpawnedFromQuestionID
                sSQL = sSQL & ", [QuestionID] = " & .QuestionID
                sSQL = sSQL & ", [Question] = " & typConnection.dbcConnector.Str2SQL(.Question)
                sSQL = sSQL & ", [AnswerType] = " & .AnswerType
                sSQL = sSQL & ", [AnswerText] = " & typConnection.dbcConnector.Str2SQL(.AnswerText)
                sSQL = sSQL & ", [AnswerNumber] = " & .AnswerNumber
                sSQL = sSQL & ", [DisplayOrder] = " & .DisplayOrder
                sSQL = sSQL & ", [EnteredByID] = " & .EnteredByID
                sSQL = sSQL & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL = sSQL & ", [LastUpdatedByID] = " & .LastUpdatedByID
                sSQL = sSQL & ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(dtUpdated)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a delete keyed on the object's ID alone. DeleteTMS_QAAnswerLine does not call it and
    ''' takes its own clause instead.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As cls_TMS_QAAnswerLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        
        Try
            sSQL = " DELETE [TMS_QAAnswerLine] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_QAAnswerLine.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must start with a space and its
    ''' own keyword. For example, " WHERE [QAAnswerID] = 7 ORDER BY [DisplayOrder]" filters and
    ''' sorts, and the default "" selects every row. The column names here must match those that
    ''' Populate_TMS_QAAnswerLine reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_QAAnswerLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [QAAnswerID] "
            sSQL = sSQL & ", [QuestionSetLineID] "
            sSQL = sSQL & ", [QuestionSetLineNo] "
            sSQL = sSQL & ", [SpawnedFromQuestionID] "
            sSQL = sSQL & ", [QuestionID] "
            sSQL = sSQL & ", [Question] "
            sSQL = sSQL & ", [AnswerType] "
            sSQL = sSQL & ", [AnswerText] "
            sSQL = sSQL & ", [AnswerNumber] "
            sSQL = sSQL & ", [DisplayOrder] "
            sSQL = sSQL & ", [EnteredByID] "
            sSQL = sSQL & ", [EnteredDate] "
            sSQL = sSQL & ", [LastUpdatedByID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & " FROM [TMS_QAAnswerLine] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overload chosen by a Long argument. For an ID of 15 it passes " WHERE [ID] = 15" to the
    ''' string overload, including the WHERE that GetSQL_TMS_QAAnswerLine expects.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswerLine(ByVal lTMS_QAAnswerLineID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_QAAnswerLine
        Dim typTMS_QAAnswerLine As New cls_TMS_QAAnswerLine

        Try
            typTMS_QAAnswerLine = GetTMS_QAAnswerLine(" WHERE [ID] = " & lTMS_QAAnswerLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QAAnswerLine
    End Function

    ''' <summary>
    ''' Only row 0 of the result is read. When the clause matches several rows the rest are ignored,
    ''' and when it matches none a default object is returned.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswerLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_QAAnswerLine
        Dim typTMS_QAAnswerLine As New cls_TMS_QAAnswerLine
        
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = GetSQL_TMS_QAAnswerLine(typConnection, sSearchClause)
            typTMS_QAAnswerLine = Populate_TMS_QAAnswerLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QAAnswerLine
    End Function

    Public Shared Function GetTMS_QAAnswerLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_QAAnswerLine)
        Dim lstOfTMS_QAAnswerLines As New List(Of cls_TMS_QAAnswerLine)
        
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = GetSQL_TMS_QAAnswerLine(typConnection, sSearchClause)
            ' If GetDataSet returns a dataset with no tables, Tables(0) throws, and the Catch
            ' returns the list as filled so far.
            Dim dtsTMS_QAAnswerLine As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            
            Dim lRow As Integer
            For lRow = 0 To dtsTMS_QAAnswerLine.Tables(0).Rows.Count - 1
                ' Each call re-checks the dataset and reads just row lRow. A row that fails inside
                ' Populate_TMS_QAAnswerLine is reported there and still adds an object, so the
                ' list length equals the row count.
                lstOfTMS_QAAnswerLines.Add(Populate_TMS_QAAnswerLine(dtsTMS_QAAnswerLine, typConnection, lRow))
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstOfTMS_QAAnswerLines
    End Function

End Class
