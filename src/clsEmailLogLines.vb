''' <summary>
''' Maps rows of the EmailLogLines table to cls_EmailLogLines objects, and builds and runs the SQL
''' that reads, inserts, updates, deletes and re-queues those rows. Reads go through
''' GetSQL_EmailLogLines, whose column names and HeaderEmailAndExportType alias are what
''' Populate_EmailLogLines expects; the string overload of GetEmailLogLines then hands the filled
''' object to clsEmailLogLineAddress for its addresses. Writers either return SQL text for the
''' caller to run or execute it through the shared clsConnectionVars, whose dbcConnector runs
''' statements and transactions and whose chlHandler receives every caught exception. The resend
''' builders copy existing lines and their EmailLogLineAddress rows into new rows reset to the
''' Pending status. Failures come back as False, a blank object, a dataset, or a LogCriticalError
''' call in place of SQL, rather than as thrown exceptions.
''' </summary>
Public Class clsEmailLogLines : Implements IDisposable

#Region "Repopulate EmailLogLines"
    ''' <summary>
    ''' Fills a new cls_EmailLogLines from row lRow (the first row by default) of the dataset's
    ''' first table, which must carry the columns produced by GetSQL_EmailLogLines. The object is
    ''' returned in every case: blank when the dataset is empty, and partly filled if a column read
    ''' throws part way, because the exception is only passed to Err_Handler.
    ''' </summary>
    Friend Shared Function Populate_EmailLogLines(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_EmailLogLines
        Dim typEmailLogLines As New cls_EmailLogLines
        Try   'Fill with stuff from the database
            ' DatasetIsEmpty has three outcomes: False means there are rows to read, Error means
            ' the query failed and the connector holds the exception, and the remaining outcome
            ' (empty) falls through and leaves the object at its defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' An lRow past the last row throws here and ends up in the Catch below.
                    Dim row As DataRow = dtsDataset.Tables(0).Rows(lRow)

                    'Lets populate the EmailLogLines object with data.
                    typEmailLogLines.ID = row("ID")
                    typEmailLogLines.HeaderID = row("HeaderID")
                    ' Text columns go through ToString so a database NULL becomes an empty string;
                    ' the numeric columns are assigned directly and so rely on the column holding
                    ' a value.
                    typEmailLogLines.Subject = row("Subject").ToString
                    typEmailLogLines.Sender = row("Sender").ToString
                    typEmailLogLines.CC = row("CC").ToString
                    typEmailLogLines.BCC = row("BCC").ToString
                    typEmailLogLines.ReplyTo = row("ReplyTo").ToString
                    typEmailLogLines.RefID = row("RefID")
                    typEmailLogLines.RefNo = row("RefNo")
                    typEmailLogLines.TypeID = row("TypeID")
                    typEmailLogLines.Emailbody = row("Emailbody").ToString
                    typEmailLogLines.LastUserID = row("LastUserID")
                    ' LastUpdated and ScheduleTime are the only columns checked for NULL; when
                    ' NULL, the property keeps the value the new object started with.
                    If Not IsDBNull(row("LastUpdated")) Then
                        typEmailLogLines.LastUpdated = row("LastUpdated")
                    End If
                    typEmailLogLines.StatusID = row("StatusID")
                    ' GroupID of 0 marks a top-level line, which is what GetEmailLogLinesDataSet
                    ' filters on.
                    typEmailLogLines.GroupID = row("GroupID")
                    typEmailLogLines.GroupStatusID = row("GroupStatusID")
                    If Not IsDBNull(row("ScheduleTime")) Then
                        typEmailLogLines.ScheduleTime = row("ScheduleTime")
                    End If
                    typEmailLogLines.TextField1 = row("TextField1").ToString
                    typEmailLogLines.TextField2 = row("TextField2").ToString
                    typEmailLogLines.TextField3 = row("TextField3").ToString
                    typEmailLogLines.NumField1 = row("NumField1")
                    typEmailLogLines.NumField2 = row("NumField2")
                    typEmailLogLines.NumField3 = row("NumField3")
                    typEmailLogLines.SendAsOneEmail = row("SendAsOneEmail")
                    ' This value comes from EmailLogHeader through a LEFT JOIN, so a line whose
                    ' HeaderID has no header row yields DBNull here.
                    typEmailLogLines._HeaderEmailAndExportType = row("HeaderEmailAndExportType")
                    row = Nothing
                ' On a failed query the connector's stored exception is reported and the blank
                ' object is still returned.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogLines
    End Function
#End Region
#Region "Update EmailLogLines"
    ''' <summary>
    ''' Writes the object's editable columns back to its row by running the statement from
    ''' GetSQL_Update_EmailLogLines, and returns the connector's success flag. If building the SQL
    ''' failed, the text is the LogCriticalError call, so that procedure is what runs.
    ''' </summary>
    Public Shared Function UpdateEmailLogLines(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try   'Update Fields with values in the database
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_EmailLogLines(typEmailLogLines, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            ' A False from ExecSQL is reported with the connector's stored exception, and the same
            ' False is returned to the caller.
            If bReturn = False Then  'The update failed
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region
#Region "Update EmailLogLine EMAILBODY"
    ''' <summary>
    ''' Update EmailLogLine EMAILBODY, LastUpdated
    ''' </summary>
    Public Shared Function UpdateEmailLogLines_Emailbody(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        ' Same flow as UpdateEmailLogLines but with the narrower statement, which also writes
        ' StatusID and GroupStatusID from the object, so those members must hold the intended
        ' values before the call.
        Dim bReturn As Boolean = False
        Try   'Update Fields with values in the database
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_EmailLogLines_EmailBody(typEmailLogLines, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If bReturn = False Then  'The update failed
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region
#Region "Insert EmailLogLines"
    ''' <summary>
    ''' Returns an INSERT for one line without running it; InsertEmailLogLine_GetID and
    ''' SaveOrUpdateEmailLogLines execute it and then read the new identity. The column list and the
    ''' VALUES list are built in the same order, so a column added to one must go at the same
    ''' position in the other.
    ''' </summary>
    Public Shared Function GetSQL_Insert_EmailLogLines(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars, Optional sSQL_EmailLogHeaderID As String = "") As String
        Dim strSQL As String = ""
        Try
            With typEmailLogLines
                strSQL = " INSERT INTO [EmailLogLines] "
                strSQL &= " ( "
                strSQL &= "  [HeaderID] "
                strSQL &= ", [Subject] "
                strSQL &= ", [Sender] "
                strSQL &= ", [CC] "
                strSQL &= ", [BCC] "
                strSQL &= ", [ReplyTo] "
                strSQL &= ", [RefID] "
                strSQL &= ", [RefNo] "
                strSQL &= ", [TypeID] "
                strSQL &= ", [Emailbody] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [TextField1] "
                strSQL &= ", [TextField2] "
                strSQL &= ", [TextField3] "
                strSQL &= ", [NumField1] "
                strSQL &= ", [NumField2] "
                strSQL &= ", [NumField3] "
                strSQL &= ", [StatusID] "
                strSQL &= ", [GroupID] "
                strSQL &= ", [GroupStatusID] "
                strSQL &= ", [ScheduleTime] "
                strSQL &= ", [SendAsOneEmail] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' When sSQL_EmailLogHeaderID is given, its text is written as-is in place of the
                ' object's HeaderID, so it can be any SQL expression valid at that point in a
                ' surrounding batch; an empty string uses .HeaderID.
                If sSQL_EmailLogHeaderID = "" Then
                    strSQL &= "  " & .HeaderID
                Else
                    strSQL &= "  " & sSQL_EmailLogHeaderID
                End If
                ' Each text value goes through Str2SQL to form its SQL literal; numeric members
                ' are appended directly through VB string conversion.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Subject)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Sender)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CC)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BCC)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReplyTo)
                strSQL &= ", " & .RefID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RefNo)
                strSQL &= ", " & .TypeID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Emailbody)
                strSQL &= ", " & .LastUserID
                ' LastUpdated is stamped with the database clock rather than taken from the
                ' object.
                strSQL &= ", getdate() "
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                strSQL &= ", " & .NumField1
                strSQL &= ", " & .NumField2
                strSQL &= ", " & .NumField3
                strSQL &= ", " & .StatusID
                strSQL &= ", " & .GroupID
                strSQL &= ", " & .GroupStatusID
                ' ScheduleTime is also set to the insert time, so any ScheduleTime on the object
                ' is not stored by this statement.
                strSQL &= ", getdate() "
                strSQL &= ", " & .SendAsOneEmail
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the method returns a call to the LogCriticalError procedure carrying
            ' the method name instead of a half-built statement, so a caller that executes the
            ' result still sends valid SQL; every builder below does the same.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
#End Region
    ''' <summary>
    ''' Builds a batch that clones one line, given by its ID, into a new row and clones that line's
    ''' addresses onto the copy. Unlike GetSQL_Insert_EmailLogLines, the copy includes Receiver and
    ''' is made entirely inside the database with INSERT ... SELECT.
    ''' </summary>
    Public Shared Function GetSQL_Resend_EmailLogLines(lEmailLogID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL &= " DECLARE @LineID AS Bigint "

            strSQL &= " INSERT INTO [EmailLogLines] "
            strSQL &= " ( "
            strSQL &= "  [HeaderID] "
            strSQL &= ", [Subject] "
            strSQL &= ", [Sender] "
            strSQL &= ", [Receiver] "
            strSQL &= ", [CC] "
            strSQL &= ", [BCC] "
            strSQL &= ", [ReplyTo] "
            strSQL &= ", [RefID] "
            strSQL &= ", [RefNo] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [Emailbody] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [TextField1] "
            strSQL &= ", [TextField2] "
            strSQL &= ", [TextField3] "
            strSQL &= ", [NumField1] "
            strSQL &= ", [NumField2] "
            strSQL &= ", [NumField3] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [GroupID] "
            strSQL &= ", [GroupStatusID] "
            strSQL &= ", [ScheduleTime] "
            strSQL &= ", [SendAsOneEmail] "
            strSQL &= " ) "
            strSQL &= " SELECT "
            strSQL &= "  [HeaderID] "
            strSQL &= ", [Subject] "
            strSQL &= ", [Sender] "
            strSQL &= ", [Receiver] "
            strSQL &= ", [CC] "
            strSQL &= ", [BCC] "
            strSQL &= ", [ReplyTo] "
            strSQL &= ", [RefID] "
            strSQL &= ", [RefNo] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [Emailbody] "
            ' These columns are not copied from the source row: LastUserID becomes the current
            ' handler user, LastUpdated and ScheduleTime become the database time, and StatusID
            ' and GroupStatusID are both set to the Pending status ID looked up through
            ' clsEmailLogLineStatusVar.
            strSQL &= ", " & typConnection.chlHandler.UserID
            strSQL &= ", getdate() "
            strSQL &= ", [TextField1] "
            strSQL &= ", [TextField2] "
            strSQL &= ", [TextField3] "
            strSQL &= ", [NumField1] "
            strSQL &= ", [NumField2] "
            strSQL &= ", [NumField3] "
            strSQL &= ", " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            strSQL &= ", [GroupID] "
            strSQL &= ", " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))    'Change to new
            strSQL &= ", getdate() "
            strSQL &= ", SendAsOneEmail "
            strSQL &= " FROM EmailLogLines "
            strSQL &= " WHERE ID = " & lEmailLogID & vbNewLine & vbNewLine
            ' @@IDENTITY is read right after the INSERT, so @LineID holds the ID of the new copy,
            ' which the address copy below links to.
            strSQL &= " SET @LineID = @@IDENTITY "
            strSQL &= " INSERT INTO EmailLogLineAddress(EmailAddress, EmailLogLineID, StatusID) "
            ' Every address of the source line is duplicated onto the new line with Pending
            ' status, so the copy is queued for all of its original recipients.
            strSQL &= " SELECT EmailLogLineAddress.EmailAddress, @LineID, " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            strSQL &= " FROM EmailLogLineAddress WHERE EmailLogLineID = " & lEmailLogID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a batch that clones every line under one header, each with its addresses, in the same
    ''' way GetSQL_Resend_EmailLogLines clones a single line, using a cursor to walk the header's
    ''' lines in ID order.
    ''' </summary>
    Public Shared Function GetSQL_Resend_EmailLogLines_ByLogHeaderID(lEmailLogHeaderID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL &= " DECLARE @EmailLogLineID AS Bigint " & vbNewLine
            strSQL &= " DECLARE @NewLineID AS Bigint " & vbNewLine
            strSQL &= " DECLARE @MaxLineID AS Bigint " & vbNewLine
            strSQL &= " SET @MaxLineID = (SELECT MAX(ID) FROM EmailLogLines WHERE HeaderID = " & lEmailLogHeaderID & ")" & vbNewLine
            ' LOCAL scopes the cursor to this batch, so the name Csr does not clash with cursors
            ' elsewhere on the connection.
            strSQL &= " DECLARE Csr Cursor LOCAL FOR " & vbNewLine
            strSQL &= "   SELECT EmailLogLines.ID FROM EmailLogLines WHERE HeaderID = " & lEmailLogHeaderID & " AND ID <= @MaxLineID ORDER BY ID " & vbNewLine
            strSQL &= " OPEN Csr " & vbNewLine
            strSQL &= " FETCH NEXT FROM Csr INTO @EmailLogLineID " & vbNewLine
            ' The loop runs while the last FETCH returned a row; the FETCH at the end of the body
            ' advances it, and CLOSE and DEALLOCATE afterwards release the cursor.
            strSQL &= " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            strSQL &= " BEGIN " & vbNewLine
            ' The loop body repeats the single-line clone of GetSQL_Resend_EmailLogLines, with the
            ' cursor variable in place of a fixed ID.
            strSQL &= "     INSERT INTO [EmailLogLines] "
            strSQL &= " ( "
            strSQL &= "  [HeaderID] "
            strSQL &= ", [Subject] "
            strSQL &= ", [Sender] "
            strSQL &= ", [Receiver] "
            strSQL &= ", [CC] "
            strSQL &= ", [BCC] "
            strSQL &= ", [ReplyTo] "
            strSQL &= ", [RefID] "
            strSQL &= ", [RefNo] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [Emailbody] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [TextField1] "
            strSQL &= ", [TextField2] "
            strSQL &= ", [TextField3] "
            strSQL &= ", [NumField1] "
            strSQL &= ", [NumField2] "
            strSQL &= ", [NumField3] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [GroupID] "
            strSQL &= ", [GroupStatusID] "
            strSQL &= ", [ScheduleTime] "
            strSQL &= ", [SendAsOneEmail] "
            strSQL &= " ) "
            strSQL &= " SELECT "
            strSQL &= "  [HeaderID] "
            strSQL &= ", [Subject] "
            strSQL &= ", [Sender] "
            strSQL &= ", [Receiver] "
            strSQL &= ", [CC] "
            strSQL &= ", [BCC] "
            strSQL &= ", [ReplyTo] "
            strSQL &= ", [RefID] "
            strSQL &= ", [RefNo] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [Emailbody] "
            strSQL &= ", " & typConnection.chlHandler.UserID
            strSQL &= ", getdate() "
            strSQL &= ", [TextField1] "
            strSQL &= ", [TextField2] "
            strSQL &= ", [TextField3] "
            strSQL &= ", [NumField1] "
            strSQL &= ", [NumField2] "
            strSQL &= ", [NumField3] "
            strSQL &= ", " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            strSQL &= ", [GroupID] "
            strSQL &= ", " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))    'Change to new
            strSQL &= ", getdate() "
            strSQL &= ", SendAsOneEmail "
            strSQL &= " FROM EmailLogLines "
            strSQL &= " WHERE ID = @EmailLogLineID " & vbNewLine
            ' @NewLineID takes the identity of the copy just inserted, so the address copy in the
            ' same iteration attaches to it.
            strSQL &= "   SET @NewLineID = @@IDENTITY " & vbNewLine
            strSQL &= "   INSERT INTO EmailLogLineAddress(EmailAddress, EmailLogLineID, StatusID) "
            strSQL &= "   SELECT EmailLogLineAddress.EmailAddress, @NewLineID, " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            strSQL &= "   FROM EmailLogLineAddress WHERE EmailLogLineID = @EmailLogLineID " & vbNewLine
            strSQL &= "   FETCH NEXT FROM Csr INTO @EmailLogLineID " & vbNewLine
            strSQL &= " END " & vbNewLine
            strSQL &= " CLOSE Csr " & vbNewLine
            strSQL &= " DEALLOCATE Csr " & vbNewLine
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a batch that re-queues only the chosen recipient rows. Each line owning at least one
    ''' listed EmailLogLineAddress ID is cloned once, only the listed addresses are copied onto the
    ''' clone, and afterwards the header status procedure runs once for each affected header.
    ''' </summary>
    Public Shared Function GetSQL_Resend_EmailLogLines_ByLogLineAddressID(lstEmailLogLineAddressID As List(Of Long), typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL &= " DECLARE @EmailLogLineID AS Bigint " & vbNewLine
            strSQL &= " DECLARE @NewLineID AS Bigint " & vbNewLine
            strSQL &= " DECLARE @EmailHeaderID AS Bigint " & vbNewLine
            strSQL &= " DECLARE Csr Cursor LOCAL FOR " & vbNewLine
            strSQL &= "   SELECT DISTINCT EmailLogLineID FROM EmailLogLineAddress WHERE ID IN(" & String.Join(",", lstEmailLogLineAddressID) & ") " & vbNewLine
            strSQL &= " OPEN Csr " & vbNewLine
            strSQL &= " FETCH NEXT FROM Csr INTO @EmailLogLineID " & vbNewLine
            strSQL &= " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            strSQL &= " BEGIN "
            strSQL &= "     INSERT INTO [EmailLogLines] "
            strSQL &= " ( "
            strSQL &= "  [HeaderID] "
            strSQL &= ", [Subject] "
            strSQL &= ", [Sender] "
            strSQL &= ", [Receiver] "
            strSQL &= ", [CC] "
            strSQL &= ", [BCC] "
            strSQL &= ", [ReplyTo] "
            strSQL &= ", [RefID] "
            strSQL &= ", [RefNo] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [Emailbody] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [TextField1] "
            strSQL &= ", [TextField2] "
            strSQL &= ", [TextField3] "
            strSQL &= ", [NumField1] "
            strSQL &= ", [NumField2] "
            strSQL &= ", [NumField3] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [GroupID] "
            strSQL &= ", [GroupStatusID] "
            strSQL &= ", [ScheduleTime] "
            strSQL &= ", [SendAsOneEmail] "
            strSQL &= " ) "
            strSQL &= " SELECT "
            strSQL &= "  [HeaderID] "
            strSQL &= ", [Subject] "
            strSQL &= ", [Sender] "
            strSQL &= ", [Receiver] "
            strSQL &= ", [CC] "
            strSQL &= ", [BCC] "
            strSQL &= ", [ReplyTo] "
            strSQL &= ", [RefID] "
            strSQL &= ", [RefNo] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [Emailbody] "
            strSQL &= ", " & typConnection.chlHandler.UserID
            strSQL &= ", getdate() "
            strSQL &= ", [TextField1] "
            strSQL &= ", [TextField2] "
            strSQL &= ", [TextField3] "
            strSQL &= ", [NumField1] "
            strSQL &= ", [NumField2] "
            strSQL &= ", [NumField3] "
            strSQL &= ", " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            strSQL &= ", [GroupID] "
            strSQL &= ", " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            strSQL &= ", getdate() "
            strSQL &= ", SendAsOneEmail "
            strSQL &= " FROM EmailLogLines "
            strSQL &= " WHERE ID = @EmailLogLineID " & vbNewLine
            strSQL &= "   SET @NewLineID = @@IDENTITY " & vbNewLine
            strSQL &= "   INSERT INTO EmailLogLineAddress(EmailAddress, EmailLogLineID, StatusID) "
            strSQL &= "   SELECT EmailLogLineAddress.EmailAddress, @NewLineID, " & Val(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            ' Filtering again on the address ID list copies only the selected recipients of this
            ' line, not all of its addresses as the other resend builders do.
            strSQL &= "   FROM EmailLogLineAddress WHERE EmailLogLineID = @EmailLogLineID AND ID IN(" & String.Join(",", lstEmailLogLineAddressID) & ")"
            strSQL &= "   FETCH NEXT FROM Csr INTO @EmailLogLineID "
            strSQL &= " END " & vbNewLine
            strSQL &= " CLOSE Csr " & vbNewLine
            strSQL &= " DEALLOCATE Csr " & vbNewLine

            ' The cursor name can be declared again only because the first cursor was deallocated
            ' just above.
            strSQL &= " DECLARE Csr Cursor LOCAL FOR " & vbNewLine
            ' Headers are found through the original lines of the selected addresses; the clones
            ' share those HeaderIDs, so each affected header is passed to
            ' UpdateEmailLogHeaderStatus once, after all copies exist.
            strSQL &= "   SELECT DISTINCT EmailLogLines.HeaderID FROM EmailLogLineAddress " & vbNewLine
            strSQL &= "   INNER JOIN EmailLogLines ON EmailLogLines.ID = EmailLogLineAddress.EmailLogLineID " & vbNewLine
            strSQL &= "   WHERE EmailLogLineAddress.ID IN(" & String.Join(",", lstEmailLogLineAddressID) & ") " & vbNewLine
            strSQL &= " OPEN Csr " & vbNewLine
            strSQL &= " FETCH NEXT FROM Csr INTO @EmailHeaderID " & vbNewLine
            strSQL &= " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            strSQL &= " BEGIN " & vbNewLine
            strSQL &= "        EXEC dbo.UpdateEmailLogHeaderStatus @EmailHeaderID " & vbNewLine
            strSQL &= "        FETCH NEXT FROM Csr INTO @EmailHeaderID " & vbNewLine
            strSQL &= " END " & vbNewLine
            strSQL &= " CLOSE Csr " & vbNewLine
            strSQL &= " DEALLOCATE Csr "
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on the object's ID that writes every column the insert writes except
    ''' GroupID, which keeps its stored value. ScheduleTime is reset to the database time rather
    ''' than taken from the object.
    ''' </summary>
    Friend Shared Function GetSQL_Update_EmailLogLines(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typEmailLogLines

                strSQL = " UPDATE [EmailLogLines] "
                strSQL &= " SET "
                strSQL &= "  [HeaderID] = " & .HeaderID
                strSQL &= ", [Subject] = " & typConnection.dbcConnector.Str2SQL(.Subject)
                strSQL &= ", [Sender] = " & typConnection.dbcConnector.Str2SQL(.Sender)
                strSQL &= ", [CC] = " & typConnection.dbcConnector.Str2SQL(.CC)
                strSQL &= ", [BCC] = " & typConnection.dbcConnector.Str2SQL(.BCC)
                strSQL &= ", [ReplyTo] = " & typConnection.dbcConnector.Str2SQL(.ReplyTo)
                strSQL &= ", [RefID] = " & .RefID
                strSQL &= ", [RefNo] = " & typConnection.dbcConnector.Str2SQL(.RefNo)
                strSQL &= ", [TypeID] = " & .TypeID
                strSQL &= ", [Emailbody] = " & typConnection.dbcConnector.Str2SQL(.Emailbody)
                strSQL &= ", [LastUserID] = " & .LastUserID
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [StatusID] = " & .StatusID
                strSQL &= ", [GroupStatusID] = " & .GroupStatusID
                strSQL &= ", [ScheduleTime] = getdate() "
                strSQL &= ", [NumField1] = " & .NumField1
                strSQL &= ", [NumField2] = " & .NumField2
                strSQL &= ", [NumField3] = " & .NumField3
                strSQL &= ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
                strSQL &= ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
                strSQL &= ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3)
                strSQL &= ", [SendAsOneEmail] = " & .SendAsOneEmail
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' SaveOrUpdateEmailLogLines sends only objects with an ID above zero here; other
                ' objects go to the insert builder instead.
                strSQL &= .ID

            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' GetSQL for Update Emaillogline Emailbody, Lastupdated, Status, GroupStatus
    ''' </summary>
    Friend Shared Function GetSQL_Update_EmailLogLines_EmailBody(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As String
        ' Only these four columns change; every other column, including ScheduleTime, keeps its
        ' stored value, unlike in the full update above.
        Dim strSQL As String = ""
        Try
            With typEmailLogLines
                strSQL = " UPDATE [EmailLogLines] "
                strSQL &= " SET "
                strSQL &= " [Emailbody] = " & typConnection.dbcConnector.Str2SQL(.Emailbody)
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [StatusID] = " & .StatusID
                strSQL &= ", [GroupStatusID] = " & .GroupStatusID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Removes the single EmailLogLines row matching the object's ID; EmailLogLineAddress rows
    ''' pointing at that line are not named in this statement.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_EmailLogLines(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [EmailLogLines] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typEmailLogLines.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the base select for lines; Populate_EmailLogLines and the dataset readers rely on
    ''' its column names. The query is wrapped in a derived table named DataTable so that
    ''' sCondition, appended verbatim after it, can filter or order by output names such as
    ''' HeaderEmailAndExportType without table prefixes; an empty condition selects every line.
    ''' </summary>
    Public Shared Function GetSQL_EmailLogLines(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT * FROM (" & vbNewLine
            strSQL &= " SELECT " & vbNewLine
            strSQL &= "  [EmailLogLines].[ID] " & vbNewLine
            strSQL &= ", [EmailLogLines].[HeaderID] " & vbNewLine
            strSQL &= ", [EmailLogLines].[Subject] " & vbNewLine
            strSQL &= ", [EmailLogLines].[Sender] " & vbNewLine
            strSQL &= ", [EmailLogLines].[Receiver] " & vbNewLine
            strSQL &= ", [EmailLogLines].[CC] " & vbNewLine
            strSQL &= ", [EmailLogLines].[BCC] " & vbNewLine
            strSQL &= ", [EmailLogLines].[ReplyTo] " & vbNewLine
            strSQL &= ", [EmailLogLines].[RefID] " & vbNewLine
            strSQL &= ", [EmailLogLines].[RefNo] " & vbNewLine
            strSQL &= ", [EmailLogLines].[TypeID] " & vbNewLine
            strSQL &= ", [EmailLogLines].[Emailbody] " & vbNewLine
            strSQL &= ", [EmailLogLines].[LastUserID] " & vbNewLine
            strSQL &= ", [EmailLogLines].[LastUpdated] " & vbNewLine
            strSQL &= ", [EmailLogLines].[TextField1] " & vbNewLine
            strSQL &= ", [EmailLogLines].[TextField2] " & vbNewLine
            strSQL &= ", [EmailLogLines].[TextField3] " & vbNewLine
            strSQL &= ", [EmailLogLines].[NumField1] " & vbNewLine
            strSQL &= ", [EmailLogLines].[NumField2] " & vbNewLine
            strSQL &= ", [EmailLogLines].[NumField3] " & vbNewLine
            strSQL &= ", [EmailLogLines].[StatusID] AS StatusID " & vbNewLine
            strSQL &= ", [EmailLogLines].[GroupID] " & vbNewLine
            strSQL &= ", [EmailLogLines].[GroupStatusID] " & vbNewLine
            strSQL &= ", [EmailLogLines].[ScheduleTime] " & vbNewLine
            strSQL &= ", [EmailLogLines].[SendAsOneEmail] " & vbNewLine
            strSQL &= ", [EmailLogHeader].[EmailAndExportType] AS HeaderEmailAndExportType " & vbNewLine
            strSQL &= " FROM [EmailLogLines] " & vbNewLine
            ' LEFT JOIN keeps lines whose HeaderID has no EmailLogHeader row, with NULL in
            ' HeaderEmailAndExportType.
            strSQL &= " LEFT JOIN [EmailLogHeader] ON [EmailLogHeader].ID = [EmailLogLines].[HeaderID] " & vbNewLine
            strSQL &= " ) AS DataTable " & vbNewLine
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Loads one line by ID through the string overload, so the same address population and filters
    ''' apply; when no row has that ID, the result is a blank object.
    ''' </summary>
    Public Shared Function GetEmailLogLines(lEmailLogLinesID As Long, typConnection As clsConnectionVars, Optional bOnlyOutstanding As Boolean = False, Optional lAddressID As Long = 0) As cls_EmailLogLines
        Dim objEmailLogLines As New cls_EmailLogLines
        Try    'Make sql statement we want to load by
            objEmailLogLines = GetEmailLogLines(" WHERE [ID] = " & lEmailLogLinesID, typConnection, bOnlyOutstanding, lAddressID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objEmailLogLines
    End Function
    ''' <summary>
    ''' Returns the raw dataset of a header's lines with GroupID 0, without building objects. On a
    ''' query error the error is reported but the dataset is still returned, so a returned DataSet
    ''' does not by itself mean the query succeeded.
    ''' </summary>
    Public Shared Function GetEmailLogLinesDataSet(lEmailLogHeaderID As Long, typConnection As clsConnectionVars) As DataSet
        Dim dtsEmailLogLines As New DataSet
        Dim strSQL As String = ""
        Try    'Make sql statement we want to load by
            Dim sCondition As String = ""

            'We only want emaillog on groupid 0 since they are the parents in this instance.
            sCondition = " WHERE [HeaderID] = " & lEmailLogHeaderID & " and GroupID = 0 "
            strSQL = GetSQL_EmailLogLines(typConnection, sCondition)

            With typConnection.dbcConnector
                dtsEmailLogLines = .GetDataSet(strSQL)
                If .DatasetIsEmpty(dtsEmailLogLines) = DBConnector.TrueFalseErrorType.Error Then
                    ' error handling
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsEmailLogLines
    End Function
    ''' <summary>
    ''' Runs the base select with the given clause and builds the object from the first matching row
    ''' only; further matches are ignored. The object is then passed to
    ''' clsEmailLogLineAddress.PopulateEmailLogLineAddresses with bOnlyOutstanding and lAddressID,
    ''' even when no row matched and the object is blank.
    ''' </summary>
    Friend Shared Function GetEmailLogLines(sSearchClause As String, typConnection As clsConnectionVars, Optional bOnlyOutstanding As Boolean = False, Optional lAddressID As Long = 0) As cls_EmailLogLines
        Dim typEmailLogLines As New cls_EmailLogLines
        Try    'Make sql statement we want to load by
            Dim strSQL As String = ""
            strSQL = GetSQL_EmailLogLines(typConnection, sSearchClause)

            'Populate the new object
            typEmailLogLines = Populate_EmailLogLines(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            clsEmailLogLineAddress.PopulateEmailLogLineAddresses(typEmailLogLines, typConnection, bOnlyOutstanding, lAddressID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogLines
    End Function
    ''' <summary>
    ''' Runs the insert from GetSQL_Insert_EmailLogLines and, on success, writes the connector's
    ''' Identity into typEmailLogLines.ID, so the caller's object afterwards refers to the new row.
    ''' The Boolean only reports whether the insert ran. No address rows are written here;
    ''' SaveOrUpdateEmailLogLines is the method that also saves addresses.
    ''' </summary>
    Public Shared Function InsertEmailLogLine_GetID(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try    'Insert values into the database
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_EmailLogLines(typEmailLogLines, typConnection) & vbNewLine

            With typConnection.dbcConnector
                'Execute the insert
                bReturn = .ExecSQL(strSQL)
                If bReturn Then
                    'We need to set the autonumber value
                    typEmailLogLines.ID = .Identity
                Else  'The insert failed
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Update Emaillogline Group And Line status, Noting that if a lAddressID is set, it should only update the status on the address.
    ''' </summary>
    Public Shared Function UpdateEmailLogLine_StatusAndGroupStatus(lEmaillogLineID As Long, eLineStatus As EnumEmailLogDetailStatus, typConnection As clsConnectionVars, Optional lAddressID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The status enum is translated to its stored status ID through
            ' clsEmailLogLineStatusVar, and Val turns the looked-up value into a number before it
            ' is written into the batch.
            Dim lStatus As Long = Val(clsEmailLogLineStatusVar.GetValue(eLineStatus, typConnection, ManageParameters.ReturnTypes.ID))
            strSQL &= "DECLARE @LineID AS BIGINT " & vbNewLine
            strSQL &= "DECLARE @GroupID AS BIGINT" & vbNewLine
            strSQL &= "DECLARE @StatusID AS BIGINT " & vbNewLine
            strSQL &= "SET @LineID = " & lEmaillogLineID & vbNewLine
            strSQL &= "SET @StatusID = " & lStatus & vbNewLine
            ' @GroupID is read as the ID of the line itself, so it equals @LineID when the line
            ' exists; the closing UPDATE therefore reaches the lines whose GroupID points at this
            ' line.
            strSQL &= "SET @GroupID = (SELECT ID FROM EmailLogLines WHERE ID = @LineID) " & vbNewLine
            ' With an address ID above zero, only that one EmailLogLineAddress row changes and the
            ' line's own StatusID and GroupStatusID stay as they were; otherwise the line and
            ' every one of its addresses get the new status.
            If lAddressID > 0 Then ' Update the individual address
                strSQL &= "UPDATE " & vbNewLine
                strSQL &= "	EmailLogLineAddress " & vbNewLine
                strSQL &= "SET " & vbNewLine
                strSQL &= "	  StatusID = @StatusID " & vbNewLine
                strSQL &= "WHERE " & vbNewLine
                strSQL &= "	ID = " & lAddressID & vbNewLine
            Else
                strSQL &= "UPDATE " & vbNewLine
                strSQL &= "	EmailLogLines " & vbNewLine
                strSQL &= "SET " & vbNewLine
                strSQL &= "	  StatusID = @StatusID " & vbNewLine
                strSQL &= "	, GroupStatusID = @StatusID " & vbNewLine
                ' LastUpdated here comes from the application's clock through Date2SQL, not from
                ' the database's getdate() used by the SQL builders.
                strSQL &= "	, LastUpdated = " & typConnection.dbcConnector.Date2SQL(Now) & vbNewLine
                strSQL &= "WHERE " & vbNewLine
                strSQL &= "	ID = @LineID " & vbNewLine

                strSQL &= "UPDATE " & vbNewLine
                strSQL &= "	EmailLogLineAddress " & vbNewLine
                strSQL &= "SET " & vbNewLine
                strSQL &= "	  StatusID = @StatusID " & vbNewLine
                strSQL &= "WHERE " & vbNewLine
                strSQL &= "	EmailLogLineID = @LineID " & vbNewLine
            End If
            strSQL &= "UPDATE " & vbNewLine
            strSQL &= "	EmailLogLines " & vbNewLine
            strSQL &= "SET " & vbNewLine
            strSQL &= "	GroupStatusID = @StatusID " & vbNewLine
            strSQL &= "WHERE " & vbNewLine
            strSQL &= "	GroupID = @GroupID " & vbNewLine

            ' The whole batch goes through clsCommonFunctions.CompleteTransaction, whose result
            ' becomes the return value; on False, the connector's stored exception is reported.
            If clsCommonFunctions.CompleteTransaction(typConnection, strSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Returns all lines in one status, lowest ID first, as a raw dataset. The status ID is
    ''' resolved through clsParamVar.GetID from the EMAILLOGDETAIL_STATUS parameters using
    ''' NumField1, rather than through clsEmailLogLineStatusVar as in the Pending lookups above.
    ''' </summary>
    Public Shared Function GetEmailLogLinesByStatus(eStatus As EnumEmailLogDetailStatus, typConnection As clsConnectionVars) As DataSet
        Dim dtsEmailLogLines As New DataSet
        Try
            Dim strSQL As String = ""
            Dim sCondition As String = ""
            sCondition = " WHERE StatusID = " & Val(clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", eStatus, ManageParameters.ReturnTypes.NumField1, True)) & vbNewLine
            sCondition &= " ORDER BY ID " & vbNewLine
            strSQL = GetSQL_EmailLogLines(typConnection, sCondition)

            dtsEmailLogLines = typConnection.dbcConnector.GetDataSet(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsEmailLogLines
    End Function
    ''' <summary>
    ''' Counts lines in the pending, sent, scheduled or failed states whose LastUpdated falls within
    ''' the last iTimeLimit minutes. Returns 0 when the result is empty or the query fails, because
    ''' intReturn is only assigned in the not-empty branch.
    ''' </summary>
    Public Shared Function GetEmailCount(iTimeLimit As Integer, typConnection As clsConnectionVars) As Integer
        Dim intReturn As Integer
        Try
            Dim strSQL As String = ""
            Dim dtsEmailLogLines As DataSet
            Dim sDate As Date
            ' The cut-off is now minus iTimeLimit minutes; for example, iTimeLimit 60 at 10:30
            ' gives 09:30, and lines updated at or after 09:30 are counted.
            sDate = Now.AddMinutes(0 - iTimeLimit)

            strSQL &= " SELECT Count(*) AS EmailCount "
            strSQL &= " FROM [EmailLogLines] "
            ' The join condition includes SendAsOneEmail = 0, so such lines count once per address
            ' row (a line with 3 addresses adds 3, one with none adds 1), while any other line
            ' matches no address and counts once.
            strSQL &= " LEFT JOIN EmailLogLineAddress ON EmailLogLineAddress.EmailLogLineID = EmailLogLines.ID AND EmailLogLines.SendAsOneEmail = 0 "
            strSQL &= " WHERE EmailLogLines.StatusID IN "
            ' Each status ID is looked up separately and written into the IN list as a number.
            strSQL &= " ( " & Val(clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ManageParameters.ReturnTypes.NumField1, False))
            strSQL &= " , " & Val(clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Send_Successful, ManageParameters.ReturnTypes.NumField1, False))
            strSQL &= " , " & Val(clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Scheduled, ManageParameters.ReturnTypes.NumField1, False))
            strSQL &= " , " & Val(clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Send_Fail, ManageParameters.ReturnTypes.NumField1, False))
            strSQL &= " ) "
            strSQL &= " AND EmailLogLines.LastUpdated >= " & typConnection.dbcConnector.Date2SQL(sDate)

            dtsEmailLogLines = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsEmailLogLines)
                Case DBConnector.TrueFalseErrorType.Error
                    ' error handling
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    intReturn = dtsEmailLogLines.Tables(0).Rows(0)!EmailCount
                Case Else
                    'do nothing as is empty and there is no error
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return intReturn
    End Function
    ''' <summary>
    ''' Saves a batch of lines in one database transaction. Lines with an ID above zero are updated;
    ''' others are inserted and given their new identity. After each line, its addresses are saved
    ''' through clsEmailLogLineAddress.SaveEmailLogLineAddress. The first failure stops the loop and
    ''' the whole batch is rolled back, so earlier lines in the list are undone too.
    ''' </summary>
    Public Shared Function SaveOrUpdateEmailLogLines(typEmailLines As List(Of cls_EmailLogLines), typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            ' ExecTransaction, CommitTransaction and RollbackTransaction below all act on the
            ' transaction opened here; with an empty list, the commit follows directly on this
            ' result.
            bReturn = typConnection.dbcConnector.BeginTransaction()
            For Each typLine As cls_EmailLogLines In typEmailLines
                If typLine.ID > 0 Then
                    'update
                    strSQL = GetSQL_Update_EmailLogLines(typLine, typConnection)
                    bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                Else
                    'Insert
                    strSQL = GetSQL_Insert_EmailLogLines(typLine, typConnection)
                    bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If bReturn Then
                        ' The new ID is written into the list item before its addresses are saved,
                        ' so SaveEmailLogLineAddress receives the line already carrying its
                        ' database ID.
                        typLine.ID = typConnection.dbcConnector.Identity
                    End If
                End If
                'now update the addresses
                If bReturn Then
                    bReturn = clsEmailLogLineAddress.SaveEmailLogLineAddress(typLine, typConnection)
                End If

                If Not bReturn Then
                    Exit For
                End If
            Next
            ' Commit runs only when every line succeeded. Rollback runs when a line failed or the
            ' commit reports failure.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The stored exception is cleared after reporting, so it no longer sits on the
                    ' connector for the next operation.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
#Region "Dispose"
    ''' <summary>
    ''' Set once Dispose has run; the class holds no resources of its own, so this flag is the only
    ''' state disposal touches.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Follows the standard IDisposable pattern; the block for managed cleanup is empty, so the
    ''' call only records that disposal happened.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' SuppressFinalize tells the runtime that no finalizer call is needed for this instance after
    ''' an explicit Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
