''' <summary>
''' Maps rows of the EmailLogLineAddress table to cls_EmailLogLineAddress objects and back, building
''' SQL text by concatenation and running it through typConnection.dbcConnector. Reads go through
''' GetSQL_EmailLogLineAddress, which appends a caller-supplied condition, and then
''' Populate_EmailLogLineAddress turns each returned row into an object. UpdateEmailLogLineAddress
''' and InsertEmailLogLineAddress each begin, execute, and commit or roll back their own
''' transaction. SaveEmailLogLineAddress only calls ExecTransaction and never begins or commits, so
''' the caller must open and finish the transaction around it. Caught exceptions are reported
''' through typConnection.chlHandler, and the methods then return False, a fallback SQL string or a
''' default-filled object instead of passing the exception up.
''' </summary>
Public Class clsEmailLogLineAddress

#Region "Populate"

    ''' <summary>
    ''' Copies the four columns of one row into a new object. If a numeric column is missing or
    ''' holds DBNull, the assignment throws and the error is reported. The partly filled object is
    ''' still returned: fields set before the failure keep their values and the rest stay at their
    ''' defaults (0 or "").
    ''' </summary>
    Public Shared Function Populate_EmailLogLineAddress(ByVal rowEmailLogLineAddress As DataRow, _
           ByVal typConnection As clsConnectionVars) As cls_EmailLogLineAddress

        Dim typEmailLogLineAddress As New cls_EmailLogLineAddress

        Try
            With rowEmailLogLineAddress
                typEmailLogLineAddress.ID = .Item("ID")
                typEmailLogLineAddress.EmailLogLineID = .Item("EmailLogLineID")
                ' ToString turns a DBNull address into an empty string, so this column does not
                ' throw the way the numeric columns above and below can.
                typEmailLogLineAddress.EmailAddress = .Item("EmailAddress").ToString
                typEmailLogLineAddress.StatusID = .Item("StatusID")

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailLogLineAddress

    End Function

#End Region

#Region "Database"

#Region "Update"

    ''' <summary>
    ''' Runs the single UPDATE in its own transaction and returns True only when both the execute
    ''' and the commit succeed. Any failed step rolls back and reports the connector's stored error
    ''' exception.
    ''' </summary>
    Public Shared Function UpdateEmailLogLineAddress(ByVal typEmailLogLineAddress As cls_EmailLogLineAddress, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateEmailLogLineAddress = False

        Try

            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_EmailLogLineAddress(typEmailLogLineAddress, typConnection)
            UpdateEmailLogLineAddress = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' Commit is attempted only after a successful execute. Its result replaces the return
            ' value, so a failed commit also reaches the rollback below.
            If UpdateEmailLogLineAddress Then
                UpdateEmailLogLineAddress = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not UpdateEmailLogLineAddress Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return UpdateEmailLogLineAddress

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Uses the same begin/execute/commit pattern as the update. After reporting a failed insert,
    ''' it also clears the connector's stored error exception.
    ''' </summary>
    Public Shared Function InsertEmailLogLineAddress(ByVal typEmailLogLineAddress As cls_EmailLogLineAddress, ByVal typConnection As clsConnectionVars) As Boolean

        InsertEmailLogLineAddress = False

        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_EmailLogLineAddress(typEmailLogLineAddress, typConnection)
            InsertEmailLogLineAddress = typConnection.dbcConnector.ExecTransaction(strSQL)
            If InsertEmailLogLineAddress Then
                InsertEmailLogLineAddress = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertEmailLogLineAddress Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return InsertEmailLogLineAddress

    End Function

    ''' <summary>
    ''' Replaces every address row of one log line: it first deletes the existing rows by
    ''' EmailLogLineID, then inserts each entry of typEmailLogLine.Addresses. A failed statement
    ''' returns False at once without rollback or reporting, leaving those to the caller's
    ''' transaction; only an exception triggers a rollback here. With an empty Addresses list, the
    ''' line ends up with no address rows and True is returned.
    ''' </summary>
    Public Shared Function SaveEmailLogLineAddress(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        SaveEmailLogLineAddress = False

        Dim strSQL As String
        Dim bSucceeded As Boolean = False

        Try
            strSQL = ""
            strSQL = "DELETE FROM EmailLogLineAddress WHERE EmailLogLineID = " & typEmailLogLine.ID
            bSucceeded = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bSucceeded = False Then
                Return False
            End If

            For Each typEmailLogLineAddress As cls_EmailLogLineAddress In typEmailLogLine.Addresses
                ' Each address is stamped with the parent's ID, so the inserted rows link to the
                ' same line whose rows were just deleted.
                typEmailLogLineAddress.EmailLogLineID = typEmailLogLine.ID

                ' An unset StatusID (0, the field default) is replaced with the ID that
                ' clsParamVar returns for Pending in the EMAILLOGDETAIL_STATUS list.
                If typEmailLogLineAddress.StatusID = 0 Then
                    typEmailLogLineAddress.StatusID = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending)
                End If

                strSQL = GetSQL_Insert_EmailLogLineAddress(typEmailLogLineAddress, typConnection)
                bSucceeded = typConnection.dbcConnector.ExecTransaction(strSQL)
                If bSucceeded = False Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

#End Region

#Region "String"

    ''' <summary>
    ''' Builds an INSERT without the ID column. Numeric values are concatenated as they are, and the
    ''' address goes through Str2SQL. Example: EmailLogLineID 42 and StatusID 3 give "... VALUES (
    ''' 42, &lt;address from Str2SQL&gt;, 3 )". On an exception the result is an EXEC
    ''' LogCriticalError statement naming this method, so a caller that executes it runs that
    ''' procedure instead of an insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_EmailLogLineAddress(ByVal typEmailLogLineAddress As cls_EmailLogLineAddress, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_EmailLogLineAddress = ""
        Try
            With typEmailLogLineAddress
                GetSQL_Insert_EmailLogLineAddress = " INSERT INTO [EmailLogLineAddress] "
                GetSQL_Insert_EmailLogLineAddress &= " ( "
                GetSQL_Insert_EmailLogLineAddress &= "  [EmailLogLineID] "
                GetSQL_Insert_EmailLogLineAddress &= ", [EmailAddress] "
                GetSQL_Insert_EmailLogLineAddress &= ", [StatusID] "
                GetSQL_Insert_EmailLogLineAddress &= " ) "
                GetSQL_Insert_EmailLogLineAddress &= " VALUES "
                GetSQL_Insert_EmailLogLineAddress &= " ( "
                GetSQL_Insert_EmailLogLineAddress &= "  " & .EmailLogLineID
                GetSQL_Insert_EmailLogLineAddress &= ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                GetSQL_Insert_EmailLogLineAddress &= ", " & .StatusID
                GetSQL_Insert_EmailLogLineAddress &= " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Sets all three non-key columns and matches on ID. An object whose ID is still 0, the field
    ''' default, produces "WHERE [ID] = 0". The exception fallback is the same as for the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_EmailLogLineAddress(ByVal typEmailLogLineAddress As cls_EmailLogLineAddress, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_EmailLogLineAddress = ""
        Try
            With typEmailLogLineAddress

                GetSQL_Update_EmailLogLineAddress = " UPDATE [EmailLogLineAddress] "
                GetSQL_Update_EmailLogLineAddress &= " SET "
                GetSQL_Update_EmailLogLineAddress &= "  [EmailLogLineID] = " & .EmailLogLineID
                GetSQL_Update_EmailLogLineAddress &= ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                GetSQL_Update_EmailLogLineAddress &= ", [StatusID] = " & .StatusID

                GetSQL_Update_EmailLogLineAddress &= " WHERE "
                GetSQL_Update_EmailLogLineAddress &= " [ID] "
                GetSQL_Update_EmailLogLineAddress &= " = "
                GetSQL_Update_EmailLogLineAddress &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a DELETE matched on ID alone, with the same LogCriticalError fallback on an
    ''' exception.
    ''' </summary>
    Public Shared Function GetSQL_Delete_EmailLogLineAddress(ByVal typEmailLogLineAddress As cls_EmailLogLineAddress, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_EmailLogLineAddress = ""
        Try
            GetSQL_Delete_EmailLogLineAddress = " DELETE [EmailLogLineAddress] "
            GetSQL_Delete_EmailLogLineAddress &= " WHERE "
            GetSQL_Delete_EmailLogLineAddress &= " [ID] = " & typEmailLogLineAddress.ID

        Catch ex As Exception
            GetSQL_Delete_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must start with a space and WHERE, or be
    ''' empty to select all rows. Every caller in this class passes a string starting with " WHERE".
    ''' </summary>
    Public Shared Function GetSQL_EmailLogLineAddress(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_EmailLogLineAddress = ""

        Try


            GetSQL_EmailLogLineAddress = " SELECT "
            GetSQL_EmailLogLineAddress &= "  [ID] "
            GetSQL_EmailLogLineAddress &= ", [EmailLogLineID] "
            GetSQL_EmailLogLineAddress &= ", [EmailAddress] "
            GetSQL_EmailLogLineAddress &= ", [StatusID] "
            GetSQL_EmailLogLineAddress &= " FROM [EmailLogLineAddress] "
            GetSQL_EmailLogLineAddress &= sCondition

        Catch ex As Exception
            GetSQL_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Delegates to the string overload with " WHERE [ID] = n". If no row matches, the returned
    ''' object keeps ID 0 and an empty address.
    ''' </summary>
    Public Shared Function GetEmailLogLineAddress(ByVal lEmailLogLineAddressID As Long, _
           ByVal typConnection As clsConnectionVars) As cls_EmailLogLineAddress

        Dim typEmailLogLineAddress As New cls_EmailLogLineAddress

        Try
            typEmailLogLineAddress = GetEmailLogLineAddress(" WHERE [ID] = " & lEmailLogLineAddressID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailLogLineAddress

    End Function

    ''' <summary>
    ''' Only the first row of the result is used. An Error result is reported, and an empty result
    ''' (True) leaves the default object untouched.
    ''' </summary>
    Public Shared Function GetEmailLogLineAddress(ByVal sSearchClause As String, _
           ByVal typConnection As clsConnectionVars) As DBStructure.cls_EmailLogLineAddress

        Dim typEmailLogLineAddress As New cls_EmailLogLineAddress

        Try
            Dim strSQL As String = ""
            strSQL = clsEmailLogLineAddress.GetSQL_EmailLogLineAddress(typConnection, sSearchClause)
            Dim aDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(aDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    typEmailLogLineAddress = Populate_EmailLogLineAddress(aDataSet.Tables(0).Rows(0), typConnection)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailLogLineAddress

    End Function

    ''' <summary>
    ''' Appends the matching rows to typEmailLogLine.Addresses without clearing the list first, so a
    ''' second call adds the rows again. Example: line ID 7, bOnlyOutstanding set and lAddressID 15
    ''' give " WHERE EmailLogLineID = 7 AND StatusID IN (a, b) AND ID = 15", where a and b are the
    ''' parameter IDs for Default_Email and Pending.
    ''' </summary>
    Public Shared Sub PopulateEmailLogLineAddresses(ByVal typEmailLogLine As cls_EmailLogLines, _
       ByVal typConnection As clsConnectionVars, Optional ByVal bOnlyOutstanding As Boolean = False, Optional ByVal lAddressID As Long = 0)

        Try
            Dim strSQL As String = ""
            Dim sCondition As String = ""
            sCondition = " WHERE EmailLogLineID = " & typEmailLogLine.ID

            If bOnlyOutstanding Then
                sCondition &= " AND StatusID IN (" & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Default_Email) ' Resent Email/Fax/SMS sets status to Default_Email
                sCondition &= ", " & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending)
                sCondition &= ")"
            End If

            ' Zero or a negative lAddressID adds no ID filter, so all rows of the line, after any
            ' status filter, are loaded.
            If lAddressID > 0 Then
                sCondition &= " AND ID = " & lAddressID
            End If

            strSQL = clsEmailLogLineAddress.GetSQL_EmailLogLineAddress(typConnection, sCondition)
            Dim aDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(aDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    For Each tblRow As DataRow In aDataSet.Tables(0).Rows
                        Dim typEmailLogLineAddress As cls_EmailLogLineAddress = Populate_EmailLogLineAddress(tblRow, typConnection)

                        typEmailLogLine.Addresses.Add(typEmailLogLineAddress)

                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Searches across all log lines for any row with this address whose ID differs from lExceptID.
    ''' The default of 0 lets every row count. An Error result returns False, the same value as "not
    ''' found", and an exception also falls through to the initial False.
    ''' </summary>
    Public Shared Function IsExist_EmailLogLineAddress(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        IsExist_EmailLogLineAddress = False
        Try

            Dim strSQL As String = ""
            strSQL = clsEmailLogLineAddress.GetSQL_EmailLogLineAddress(typConnection, " WHERE [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim aDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim eCheck As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(aDataSet)
            Select Case eCheck
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#End Region

End Class

#Region "Type"

Public Class cls_EmailLogLineAddress
    Public ID As Long
    Public EmailLogLineID As Long
    Public EmailAddress As String = ""
    Public StatusID As Long

End Class

#End Region
