''' <summary>
''' Maps rows of the QA_QuestionMultipleChoice table to cls_QA_QuestionMultipleChoice objects and
''' back, and fills DevExpress combo editors with option text. Reads go through
''' GetSQL_QA_QuestionMultipleChoice, the connector's GetDataSet, then one of the Populate
''' overloads. Writes go through a GetSQL_ builder whose string is handed to the connector's
''' ExecSQL. Every method uses the shared clsConnectionVars for both its connector and its error
''' handler, and reports failures there instead of throwing, so callers get back a default object, a
''' partial list or False. Condition strings are spliced into the SQL text unchanged.
''' </summary>
Public Class clsQAQuestionMultipleChoice

    ''' <summary>
    ''' Reads one row of the dataset's first table into a new object, or leaves that object at its
    ''' defaults.
    ''' </summary>
    Public Shared Function Populate_QA_QuestionMultipleChoice(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_QA_QuestionMultipleChoice
        Dim typQA_QuestionMultipleChoice As New cls_QA_QuestionMultipleChoice

        Try

            ' DatasetIsEmpty decides the path: -1 reports the connector's stored exception, 0
            ' reads one row, and any other result matches neither case, so the new object comes
            ' back with its default field values.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case 0
                    ' lRow picks the row, 0 by default; a row index past the end of the table
                    ' throws and is reported by the Catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' The numeric casts throw on a DBNull column, leaving the remaining fields
                        ' at their defaults, whereas ToString on DBNull gives an empty string, so
                        ' only the two text columns tolerate nulls.
                        typQA_QuestionMultipleChoice.ID = CLng(.Item("ID"))
                        typQA_QuestionMultipleChoice.QuestionID = CLng(.Item("QuestionID"))
                        typQA_QuestionMultipleChoice.DisplayOrder = CInt(.Item("DisplayOrder"))
                        typQA_QuestionMultipleChoice.OptionText = .Item("OptionText").ToString
                        typQA_QuestionMultipleChoice.CorrectFlag = CInt(.Item("CorrectFlag"))
                        typQA_QuestionMultipleChoice.IncorrectFlag = CInt(.Item("IncorrectFlag"))
                        typQA_QuestionMultipleChoice.IncorrectPrompt = .Item("IncorrectPrompt").ToString
                        typQA_QuestionMultipleChoice.SelectedQuestionID = CLng(.Item("SelectedQuestionID"))
                        typQA_QuestionMultipleChoice.UnSelectedQuestionID = CLng(.Item("UnSelectedQuestionID"))
                    End With
            End Select

        Catch ex As Exception

            ' Fields set before the failure keep their values, so a partly filled object is
            ' returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return (typQA_QuestionMultipleChoice)

    End Function

    ''' <summary>
    ''' Uses the same column mapping as the DataSet overload, but for one row of a DataView as
    ''' passed in by GetAllMultipleChoiceOptions; there is no emptiness check here because that
    ''' caller only hands over rows that exist.
    ''' </summary>
    Public Shared Function Populate_QA_QuestionMultipleChoice(ByVal datRow As DataRowView, ByVal typConnection As clsConnectionVars) As cls_QA_QuestionMultipleChoice
        Dim typQA_QuestionMultipleChoice As New cls_QA_QuestionMultipleChoice

        Try


            typQA_QuestionMultipleChoice.ID = CLng(datRow.Item("ID"))
            typQA_QuestionMultipleChoice.QuestionID = CLng(datRow.Item("QuestionID"))
            typQA_QuestionMultipleChoice.DisplayOrder = CInt(datRow.Item("DisplayOrder"))
            typQA_QuestionMultipleChoice.OptionText = datRow.Item("OptionText").ToString
            typQA_QuestionMultipleChoice.CorrectFlag = CInt(datRow.Item("CorrectFlag"))
            typQA_QuestionMultipleChoice.IncorrectFlag = CInt(datRow.Item("IncorrectFlag"))
            typQA_QuestionMultipleChoice.IncorrectPrompt = datRow.Item("IncorrectPrompt").ToString
            typQA_QuestionMultipleChoice.SelectedQuestionID = CLng(datRow.Item("SelectedQuestionID"))
            typQA_QuestionMultipleChoice.UnSelectedQuestionID = CLng(datRow.Item("UnSelectedQuestionID"))

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return (typQA_QuestionMultipleChoice)

    End Function

    ''' <summary>
    ''' Builds the UPDATE with GetSQL_Update_QA_QuestionMultipleChoice and runs it, returning True
    ''' only when ExecSQL reports success.
    ''' </summary>
    Public Shared Function UpdateQA_QuestionMultipleChoice(ByVal typQA_QuestionMultipleChoice As cls_QA_QuestionMultipleChoice, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = clsQAQuestionMultipleChoice.GetSQL_Update_QA_QuestionMultipleChoice(typQA_QuestionMultipleChoice, typConnection)
            ' If the builder caught an exception it returned an EXEC LogCriticalError statement,
            ' and that statement is what gets executed here in place of the update.
            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnOK Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' sCondition must be the full clause, such as "WHERE [ID] = 5"; an empty string gives a DELETE
    ''' with no WHERE, which SQL Server applies to every row of the table.
    ''' </summary>
    Public Shared Function DeleteQA_QuestionMultipleChoice(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = clsQAQuestionMultipleChoice.GetSQL_Delete_QA_QuestionMultipleChoice(sCondition, typConnection)
            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnOK Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Follows the same pattern as the update: build the INSERT, execute it, and report the
    ''' connector's error when ExecSQL returns False.
    ''' </summary>
    Public Shared Function InsertQA_QuestionMultipleChoice(ByVal typQA_QuestionMultipleChoice As cls_QA_QuestionMultipleChoice, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = clsQAQuestionMultipleChoice.GetSQL_Insert_QA_QuestionMultipleChoice(typQA_QuestionMultipleChoice, typConnection)
            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnOK Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnOK

    End Function

    Public Shared Function GetSQL_Insert_QA_QuestionMultipleChoice(ByVal typQA_QuestionMultipleChoice As cls_QA_QuestionMultipleChoice, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String  = ""

        Try

            With typQA_QuestionMultipleChoice

                ' An empty OptionText is reported and stops the build, so the empty sSQL string is
                ' what the caller passes on to ExecSQL.
                If .OptionText = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[OptionText] cannot be empty.", MsgBoxStyle.Critical) : Return (sSQL)

                ' [ID] is left out of the column list, so the object's ID plays no part in an
                ' insert.
                sSQL = " INSERT INTO [QA_QuestionMultipleChoice] "
                sSQL &= " ( "
                sSQL &= "  [QuestionID] "
                sSQL &= ", [DisplayOrder] "
                sSQL &= ", [OptionText] "
                sSQL &= ", [CorrectFlag] "
                sSQL &= ", [IncorrectFlag] "
                sSQL &= ", [IncorrectPrompt] "
                sSQL &= ", [SelectedQuestionID] "
                sSQL &= ", [UnSelectedQuestionID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(.QuestionID)
                sSQL &= ", " & CStr(.DisplayOrder)
                ' Text values go through the connector's Str2SQL, while numbers are written with
                ' CStr and no quoting; for example, QuestionID 12 and DisplayOrder 3 start the
                ' VALUES list as "12, 3, ".
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OptionText)
                sSQL &= ", " & CStr(.CorrectFlag)
                sSQL &= ", " & CStr(.IncorrectFlag)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
                sSQL &= ", " & CStr(.SelectedQuestionID)
                sSQL &= ", " & CStr(.UnSelectedQuestionID)
                sSQL &= " ) "

            End With

        Catch ex As Exception

            ' On failure the method returns a call to the LogCriticalError procedure with this
            ' method's name, so the caller's ExecSQL runs that instead of a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Return the SQL Statment
        Return (sSQL)

    End Function

    ''' <summary>
    ''' Overwrites every column except ID for the row whose [ID] equals the object's ID; an object
    ''' that was never loaded keeps ID 0 and so matches only a row with ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_QuestionMultipleChoice(ByVal typQA_QuestionMultipleChoice As cls_QA_QuestionMultipleChoice, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String     = ""

        Try

            With typQA_QuestionMultipleChoice
                If .OptionText = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[OptionText] cannot be empty.", MsgBoxStyle.Critical) : Return (sSQL)

                sSQL = " UPDATE [QA_QuestionMultipleChoice] "
                sSQL &= " SET "
                sSQL &= "  [QuestionID] = " & CStr(.QuestionID)
                sSQL &= ", [DisplayOrder] = " & CStr(.DisplayOrder)
                sSQL &= ", [OptionText] = " & typConnection.dbcConnector.Str2SQL(.OptionText)
                sSQL &= ", [CorrectFlag] = " & CStr(.CorrectFlag)
                sSQL &= ", [IncorrectFlag] = " & CStr(.IncorrectFlag)
                sSQL &= ", [IncorrectPrompt] = " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
                sSQL &= ", [SelectedQuestionID] = " & CStr(.SelectedQuestionID)
                sSQL &= ", [UnSelectedQuestionID] = " & CStr(.UnSelectedQuestionID)
                ' For ID 42 the statement ends with " WHERE  [ID]  = 42".
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Return the SQL Statment
        Return (sSQL)

    End Function

    Public Shared Function GetSQL_Delete_QA_QuestionMultipleChoice(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            ' The condition is appended after one space with no checks, so its text decides which
            ' rows go.
            sSQL = " DELETE [QA_QuestionMultipleChoice] "
            sSQL &= " "
            sSQL &= sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return (sSQL)

    End Function

    Public Shared Function GetSQL_QA_QuestionMultipleChoice(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String  = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [QuestionID] "
            sSQL &= ", [DisplayOrder] "
            sSQL &= ", [OptionText] "
            sSQL &= ", [CorrectFlag] "
            sSQL &= ", [IncorrectFlag] "
            sSQL &= ", [IncorrectPrompt] "
            sSQL &= ", [SelectedQuestionID] "
            sSQL &= ", [UnSelectedQuestionID] "
            sSQL &= " FROM [QA_QuestionMultipleChoice] "
            ' The FROM text already ends with a space, so a clause such as "WHERE [ID] = 5" needs
            ' no leading space; the default empty condition selects every row.
            sSQL &= sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return (sSQL)

    End Function


    ''' <summary>
    ''' Wraps the ID in a WHERE clause and calls the String overload; for example, ID 7 becomes "
    ''' WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetQA_QuestionMultipleChoice(ByVal lQA_QuestionMultipleChoiceID As Long, ByVal typConnection As clsConnectionVars) As cls_QA_QuestionMultipleChoice
        Dim typQA_QuestionMultipleChoice As New cls_QA_QuestionMultipleChoice

        Try

            ' Passing a String here selects the search-clause overload rather than calling this
            ' one again.
            typQA_QuestionMultipleChoice = clsQAQuestionMultipleChoice.GetQA_QuestionMultipleChoice(" WHERE [ID] = " & CStr(lQA_QuestionMultipleChoiceID), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return (typQA_QuestionMultipleChoice)

    End Function

    Public Shared Function GetQA_QuestionMultipleChoice(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_QuestionMultipleChoice

        '----------------------------------------------------------------------
        ' Populate with first option found using search condition
        '----------------------------------------------------------------------

        Dim typQA_QuestionMultipleChoice As New cls_QA_QuestionMultipleChoice

        Try

            Dim sSQL As String = ""

            sSQL = clsQAQuestionMultipleChoice.GetSQL_QA_QuestionMultipleChoice(typConnection, sSearchClause)
            ' Populate is called with its default row 0, so when several rows match only the first
            ' one the database returns is used; the SELECT has no ORDER BY, so that row is not
            ' chosen by DisplayOrder.
            typQA_QuestionMultipleChoice = clsQAQuestionMultipleChoice.Populate_QA_QuestionMultipleChoice(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return (typQA_QuestionMultipleChoice)

    End Function

    ''' <summary>
    ''' Loads every option of one question as a list; an error part-way through returns the options
    ''' read so far.
    ''' </summary>
    Public Shared Function GetAllMultipleChoiceOptions(ByVal lQuestionID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_QA_QuestionMultipleChoice)
        Dim typList As New List(Of cls_QA_QuestionMultipleChoice)

        Try

            Dim sSQL As String = ""

            ' No ORDER BY is added and the view is unsorted, so the list follows the order the
            ' database returned rather than DisplayOrder.
            sSQL = clsQAQuestionMultipleChoice.GetSQL_QA_QuestionMultipleChoice(typConnection, " WHERE QuestionID = " & lQuestionID.ToString)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Going through DefaultView gives each row as a DataRowView, which selects the row
            ' overload of Populate.
            For Each dtvRowView As DataRowView In dtsDataset.Tables(0).DefaultView
                Dim typQAQuestionMultipleChoice As New cls_QA_QuestionMultipleChoice
                typQAQuestionMultipleChoice = clsQAQuestionMultipleChoice.Populate_QA_QuestionMultipleChoice(dtvRowView, typConnection)
                typList.Add(typQAQuestionMultipleChoice)
            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return (typList)

    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Nothing; it is called for its effect of
    ''' refilling the checked combo with the question's option texts.
    ''' </summary>
    Public Shared Function LoadMultipleChoiceOptions(ByVal lQuestionID As Long, ByVal ccbeMultiChoice As DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit, ByVal typConnection As clsConnectionVars)

        Try

            ' Options come from the question's MultipleChoiceLines rather than from
            ' GetAllMultipleChoiceOptions; if loading the question throws, the Clear below never
            ' runs and the old items remain.
            Dim typQuestion As cls_QA_Question = clsQA_Question.GetQA_Question(lQuestionID, typConnection)
            ' Clearing first keeps repeated loads from adding duplicate entries.
            ccbeMultiChoice.Items.Clear()

            For Each typQuestionMultipleChoice In typQuestion.MultipleChoiceLines
                ' Each entry holds only the option text, added unchecked and enabled, so a
                ' selection maps back to an option by its text, not by its ID.
                ccbeMultiChoice.Items.Add(typQuestionMultipleChoice.OptionText, System.Windows.Forms.CheckState.Unchecked, True)
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Works like the overload above, but for a plain combo box whose items are the option texts
    ''' alone.
    ''' </summary>
    Public Shared Function LoadMultipleChoiceOptions(ByVal lQuestionID As Long, ByVal cbMultiChoice As DevExpress.XtraEditors.Repository.RepositoryItemComboBox, ByVal typConnection As clsConnectionVars)

        Try

            Dim typQuestion As cls_QA_Question = clsQA_Question.GetQA_Question(lQuestionID, typConnection)
            cbMultiChoice.Items.Clear()

            For Each typQuestionMultipleChoice In typQuestion.MultipleChoiceLines
                cbMultiChoice.Items.Add(typQuestionMultipleChoice.OptionText)
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
