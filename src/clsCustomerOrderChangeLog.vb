' Reads and writes rows of a customer-order change log, and builds new log entries by comparing
' two customer-order objects field by field. GetLstChangedFields_ToLog walks the new object's
' public members by reflection, calls CheckIfNeedToLogThisFieldName to learn whether each member
' name is a logged field for the order's principal, and makes an entry for each value that
' differs. SaveCustomerOrderChangeLog then inserts the entries one at a time. The check leaves the
' reason in two shared fields, which the comparer reads straight after each call, so the check
' must run before each entry is built. Reads go through GetSQL_CustomerOrderChangeLog and then
' Populate_CustomerOrderChangeLog, and errors go to the connection's handler instead of being
' thrown.
Imports CentralHandlerLibrary

Public Class clsCustomerOrderChangeLog

    ''' <summary>
    ''' Set by CheckIfNeedToLogThisFieldName, which resets it to 0 on every call and sets it to the
    ''' reason's ID only when exactly one reason row matches; GetLstChangedFields_ToLog copies it
    ''' into each new entry's ReasonID.
    ''' </summary>
    Private Shared _lOneReasonID As Int64 = 0
    ''' <summary>
    ''' Companion to the reason ID above: reset to empty on every check and filled with the reason's
    ''' Code under the same single-row condition.
    ''' </summary>
    Private Shared _sOneReasonCode As String = ""

    ''' <summary>
    ''' Maps row iRow of the first table into a new object. An empty dataset returns a default
    ''' object without reporting anything. An error from the emptiness check, or any exception, is
    ''' reported and the object is still returned, possibly only partly filled. iRow must be below
    ''' the row count, or the indexing throws and the Catch reports it.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderChangeLog(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Int32 = 0) As cls_CustomerOrderChangeLog
        Dim CustomerOrderChangeLogObject As New cls_CustomerOrderChangeLog
        Try

            ' The check has three outcomes, and only False leads to reading the row; Error is
            ' reported in the Else branch.
            Dim txType As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If txType <> DBConnector.TrueFalseErrorType.Error Then
                If txType = DBConnector.TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        CustomerOrderChangeLogObject.ID = .Item("ID")
                        CustomerOrderChangeLogObject.CustomerOrderID = .Item("CustomerOrderID")
                        CustomerOrderChangeLogObject.ChangedFieldID = .Item("ChangedFieldID")
                        ' ToString turns a DBNull before or after value into an empty string, but
                        ' the ID columns are assigned directly, so a DBNull in those throws and is
                        ' reported by the Catch.
                        CustomerOrderChangeLogObject.ValueBefore = .Item("ValueBefore").ToString
                        CustomerOrderChangeLogObject.ValueAfter = .Item("ValueAfter").ToString
                        CustomerOrderChangeLogObject.ReasonID = .Item("ReasonID")
                        CustomerOrderChangeLogObject.UserID = .Item("UserID")
                        ' The dates are assigned only when not null, so a null column leaves the
                        ' object's default date.
                        If Not IsDBNull(.Item("DateUpdated")) Then CustomerOrderChangeLogObject.DateUpdated = .Item("DateUpdated")
                        If Not IsDBNull(.Item("DateSent")) Then CustomerOrderChangeLogObject.DateSent = .Item("DateSent")

                        ' These underscore columns are not in the log table; they come from the
                        ' aliases in GetSQL_CustomerOrderChangeLog, so a dataset from another
                        ' query lacks them and the lookup throws.
                        CustomerOrderChangeLogObject._PrincipalID = .Item("_PrincipalID")
                        CustomerOrderChangeLogObject._ReasonCode = .Item("_ReasonCode")
                        CustomerOrderChangeLogObject._ChangedFieldName = .Item("_ChangedFieldName")
                        CustomerOrderChangeLogObject._EventCode = .Item("_EventCode")

                    End With
                End If
            Else
                ' Reports the exception held by the connector, since no exception was thrown here.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return CustomerOrderChangeLogObject
    End Function

    ''' <summary>
    ''' Runs the statement from GetSQL_Update_CustomerOrderChangeLog in its own transaction. It
    ''' commits only if execution returned True, and it returns True only when the commit also
    ''' succeeds. Any False result or exception rolls back and is reported.
    ''' </summary>
    Public Shared Function UpdateCustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateCustomerOrderChangeLog = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_CustomerOrderChangeLog(typCustomerOrderChangeLog, typConnection)
            UpdateCustomerOrderChangeLog = typConnection.dbcConnector.ExecTransaction(sSQL)

            If UpdateCustomerOrderChangeLog Then
                ' The commit result overwrites the execution result, so a failed commit also falls
                ' into the rollback below.
                UpdateCustomerOrderChangeLog = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not UpdateCustomerOrderChangeLog Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same transaction pattern as the update, except that after reporting a failure it also clears
    ''' the connector's stored error.
    ''' </summary>
    Public Shared Function InsertCustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As clsConnectionVars) As Boolean
        InsertCustomerOrderChangeLog = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_CustomerOrderChangeLog(typCustomerOrderChangeLog, typConnection)
            InsertCustomerOrderChangeLog = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertCustomerOrderChangeLog Then
                InsertCustomerOrderChangeLog = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertCustomerOrderChangeLog Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The update path does not make this call, so there a stored error stays on the
                ' connector after reporting.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch exError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ID and DateSent are left out of the column list. Numbers are concatenated as text, and
    ''' strings and dates go through the connector's Str2SQL and Date2SQL. For example,
    ''' CustomerOrderID 42 and ChangedFieldID 7 add "  42" and ", 7" to the VALUES list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_CustomerOrderChangeLog = ""
        Try
            With typCustomerOrderChangeLog
                GetSQL_Insert_CustomerOrderChangeLog = " INSERT INTO [CustomerOrderChangeLog] "
                GetSQL_Insert_CustomerOrderChangeLog &= " ( "
                GetSQL_Insert_CustomerOrderChangeLog &= "  [CustomerOrderID] "
                GetSQL_Insert_CustomerOrderChangeLog &= ", [ChangedFieldID] "
                GetSQL_Insert_CustomerOrderChangeLog &= ", [ValueBefore] "
                GetSQL_Insert_CustomerOrderChangeLog &= ", [ValueAfter] "
                GetSQL_Insert_CustomerOrderChangeLog &= ", [ReasonID] "
                GetSQL_Insert_CustomerOrderChangeLog &= ", [UserID] "
                GetSQL_Insert_CustomerOrderChangeLog &= ", [DateUpdated] "
                GetSQL_Insert_CustomerOrderChangeLog &= " ) "
                GetSQL_Insert_CustomerOrderChangeLog &= " VALUES "
                GetSQL_Insert_CustomerOrderChangeLog &= " ( "
                GetSQL_Insert_CustomerOrderChangeLog &= "  " & .CustomerOrderID
                GetSQL_Insert_CustomerOrderChangeLog &= ", " & .ChangedFieldID
                GetSQL_Insert_CustomerOrderChangeLog &= ", " & typConnection.dbcConnector.Str2SQL(.ValueBefore)
                GetSQL_Insert_CustomerOrderChangeLog &= ", " & typConnection.dbcConnector.Str2SQL(.ValueAfter)
                GetSQL_Insert_CustomerOrderChangeLog &= ", " & .ReasonID
                GetSQL_Insert_CustomerOrderChangeLog &= ", " & .UserID
                GetSQL_Insert_CustomerOrderChangeLog &= ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                GetSQL_Insert_CustomerOrderChangeLog &= " ) "
            End With
        Catch exError As Exception
            ' On failure the result is an EXEC LogCriticalError statement naming this method
            ' rather than an empty string, so the caller's transaction executes that statement
            ' instead.
            GetSQL_Insert_CustomerOrderChangeLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes every stored column, DateSent included, and keys on ID. For ID 15 the text ends "
    ''' WHERE  [ID]  = 15".
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_CustomerOrderChangeLog = ""
        Try
            With typCustomerOrderChangeLog
                GetSQL_Update_CustomerOrderChangeLog = " UPDATE [CustomerOrderChangeLog] "
                GetSQL_Update_CustomerOrderChangeLog &= " SET "
                GetSQL_Update_CustomerOrderChangeLog &= "  [CustomerOrderID] = " & .CustomerOrderID
                GetSQL_Update_CustomerOrderChangeLog &= ", [ChangedFieldID] = " & .ChangedFieldID
                GetSQL_Update_CustomerOrderChangeLog &= ", [ValueBefore] = " & typConnection.dbcConnector.Str2SQL(.ValueBefore)
                GetSQL_Update_CustomerOrderChangeLog &= ", [ValueAfter] = " & typConnection.dbcConnector.Str2SQL(.ValueAfter)
                GetSQL_Update_CustomerOrderChangeLog &= ", [ReasonID] = " & .ReasonID
                GetSQL_Update_CustomerOrderChangeLog &= ", [UserID] = " & .UserID
                GetSQL_Update_CustomerOrderChangeLog &= ", [DateUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                GetSQL_Update_CustomerOrderChangeLog &= ", [DateSent] = " & typConnection.dbcConnector.Date2SQL(.DateSent)
                GetSQL_Update_CustomerOrderChangeLog &= " WHERE "
                GetSQL_Update_CustomerOrderChangeLog &= " [ID] "
                GetSQL_Update_CustomerOrderChangeLog &= " = "
                GetSQL_Update_CustomerOrderChangeLog &= .ID
            End With
        Catch exError As Exception
            GetSQL_Update_CustomerOrderChangeLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_CustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_CustomerOrderChangeLog = ""
        Try
            ' Deletes by ID alone; only the ID of the passed object is read.
            GetSQL_Delete_CustomerOrderChangeLog = " DELETE [CustomerOrderChangeLog] "
            GetSQL_Delete_CustomerOrderChangeLog &= " WHERE "
            GetSQL_Delete_CustomerOrderChangeLog &= " [ID] = " & typCustomerOrderChangeLog.ID

        Catch exError As Exception
            GetSQL_Delete_CustomerOrderChangeLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the last join. It must therefore begin with its own
    ''' clause keyword, such as WHERE, and refer to the CLG alias, as GetCustomerOrderChangeLog
    ''' does.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderChangeLog(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_CustomerOrderChangeLog = ""
        Try
            GetSQL_CustomerOrderChangeLog = " SELECT "
            GetSQL_CustomerOrderChangeLog &= "  CLG.[ID] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[CustomerOrderID] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[ChangedFieldID] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[ValueBefore] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[ValueBefore] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[ValueAfter] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[ReasonID] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[UserID] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[DateUpdated] "
            GetSQL_CustomerOrderChangeLog &= ", CLG.[DateSent] "
            ' The ISNull defaults keep the underscore columns non-null when a join finds nothing,
            ' which Populate_CustomerOrderChangeLog relies on because it assigns them without null
            ' checks.
            GetSQL_CustomerOrderChangeLog &= ", ISNull(ORD.PrincipalID, 0) as _PrincipalID "
            GetSQL_CustomerOrderChangeLog &= ", ISNull(PFN.Code, '') as _ChangedFieldName "
            GetSQL_CustomerOrderChangeLog &= ", ISNull(PRS.Code, '') as _ReasonCode "
            ' The event code comes from the reason-field Param row that matches the log row's
            ' reason, field and principal.
            GetSQL_CustomerOrderChangeLog &= ", ISNull(PRSF.TextField1, '') as _EventCode "
            GetSQL_CustomerOrderChangeLog &= " FROM [CustomerOrderChangeLog]  as CLG "
            ' A missing order gives a null PrincipalID, which the isnull in the reason-field join
            ' turns into 0 for the principal match.
            GetSQL_CustomerOrderChangeLog &= " LEFT JOIN CustomerOrder as ORD On ORD.ID = CLG.CustomerOrderID "
            GetSQL_CustomerOrderChangeLog &= " LEFT JOIN Param as PFN On PFN.ID = CLG.ChangedFieldID "
            GetSQL_CustomerOrderChangeLog &= " LEFT JOIN Param as PRS On PRS.ID = CLG.ReasonID "
            ' If more than one reason-field Param row matches these three numbers, the log row
            ' comes back once per match.
            GetSQL_CustomerOrderChangeLog &= " LEFT JOIN Param as PRSF On PRSF.Param = 'CUSTOMER_ORDER_CHANGE_LOG_REASON_FIELD' AND PRSF.Numfield1 = CLG.ReasonID AND PRSF.Numfield2 =  CLG.ChangedFieldID AND PRSF.Numfield3 = isnull(ORD.PrincipalID, 0) "
            ' With the default empty condition, every log row is selected.
            GetSQL_CustomerOrderChangeLog &= sCondition

        Catch exError As Exception
            ' Same fallback as the insert builder: the caller receives an EXEC LogCriticalError
            ' statement naming this method.
            GetSQL_CustomerOrderChangeLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE on CLG.ID and delegates to the string overload; ID 123 gives " WHERE
    ''' CLG.ID = 123".
    ''' </summary>
    Public Shared Function GetCustomerOrderChangeLog(ByVal lCustomerOrderChangeLogID As Int64, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderChangeLog
        GetCustomerOrderChangeLog = New cls_CustomerOrderChangeLog
        Try
            GetCustomerOrderChangeLog = GetCustomerOrderChangeLog(" WHERE CLG.ID = " & lCustomerOrderChangeLogID, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped, because Populate_CustomerOrderChangeLog is
    ''' called with its default iRow of 0.
    ''' </summary>
    Public Shared Function GetCustomerOrderChangeLog(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderChangeLog
        GetCustomerOrderChangeLog = New cls_CustomerOrderChangeLog
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CustomerOrderChangeLog(typConnection, sSearchClause)
            GetCustomerOrderChangeLog = Populate_CustomerOrderChangeLog(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Each entry is inserted through InsertCustomerOrderChangeLog in its own transaction, so
    ''' entries already committed stay committed if a later one fails. Each failure is reported by
    ''' the insert itself, and the loop carries on with the next entry.
    ''' </summary>
    Public Shared Function SaveCustomerOrderChangeLog(ByVal lstChangeLog As List(Of cls_CustomerOrderChangeLog), ByVal typConnection As clsConnectionVars) As DataSet
        Try

            For Each typChangeLog As cls_CustomerOrderChangeLog In lstChangeLog
                InsertCustomerOrderChangeLog(typChangeLog, typConnection)
            Next

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the active reason-field Param rows, joined to their reason and field Params, limited
    ''' to the field names found in the list.
    ''' </summary>
    Public Shared Function GetCustomerOrderChangeLogReasons(ByVal lstChangedFields As List(Of cls_CustomerOrderChangeLog), ByVal typConnection As clsConnectionVars) As DataSet
        GetCustomerOrderChangeLogReasons = New DataSet
        Try
            Dim sSQL As String = ""
            Dim sIn As String = ""

            For Each changeLog As cls_CustomerOrderChangeLog In lstChangedFields
                If sIn <> "" Then sIn &= ","
                ' Each name is quoted with its single quotes doubled, so the names Qty and Ship'To
                ' build " 'Qty' , 'Ship''To' ".
                sIn &= " '" & Replace(changeLog._ChangedFieldName, "'", "''") & "' "
            Next

            ' No principal filter is applied here; the reason's NumField1 is returned as
            ' PrincipalID for the caller.
            sSQL = "SELECT PRM.*, FLD.Code as FieldName, RSN.ID as ReasonID, RSN.NumField1 as PrincipalID, RSN.Code as ReasonCode, RSN.Description as ReasonDescription"
            sSQL &= " FROM Param PRM"
            sSQL &= " JOIN Param RSN on RSN.ID = PRM.Numfield1 "
            sSQL &= " JOIN Param FLD on FLD.ID = PRM.Numfield2 "
            sSQL &= " WHERE PRM.Param = 'CUSTOMER_ORDER_CHANGE_LOG_REASON_FIELD' AND PRM.ACTIVE = 1 "
            ' With an empty list no IN filter is added, so every active reason-field row is
            ' returned.
            If sIn.Trim <> "" Then
                sSQL &= " AND FLD.Code in (" & sIn & ")"
            End If
            GetCustomerOrderChangeLogReasons = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Both objects are read by member name, so they are expected to be of the same type. Values
    ''' are compared as text, and a pair whose ToString output matches counts as unchanged. UserID
    ''' and DateUpdated are not set on the entries built here.
    ''' </summary>
    Public Shared Function GetLstChangedFields_ToLog(ByVal typOriginalObject As cls_CustomerOrder, ByVal typNewObject As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As List(Of cls_CustomerOrderChangeLog)
        GetLstChangedFields_ToLog = New List(Of cls_CustomerOrderChangeLog)

        Try
            Dim CustomerOrder_FieldInfoNew As Reflection.FieldInfo
            Dim CustomerOrder_FieldInfoOld As Reflection.FieldInfo

            Dim lPrincipalID As Int32 = typNewObject.PrincipalID

            Dim lChangedFieldID As Int64 = 0
            Dim sField As String = ""
            Dim ChangeLogObject As New cls_CustomerOrderChangeLog

            ' GetMembers returns public methods and properties as well as fields, and every member
            ' name goes through the database check below.
            For Each Field As Reflection.MemberInfo In typNewObject.GetType().GetMembers()
                sField = Field.Name
                Try
                    ' Besides returning the field's Param ID, this call sets the shared reason ID
                    ' and code that are copied into the entry below.
                    lChangedFieldID = CheckIfNeedToLogThisFieldName(sField, typNewObject.PrincipalID, typConnection)

                    If lChangedFieldID > 0 Then

                        Try
                            ' The first member with the name is cast to FieldInfo. For a property
                            ' or method the cast throws, and the member is skipped by the Continue
                            ' For in the Catch.
                            CustomerOrder_FieldInfoOld = CType(typOriginalObject.GetType().GetMember(Field.Name)(0), Reflection.FieldInfo)
                            CustomerOrder_FieldInfoNew = CType(typNewObject.GetType().GetMember(Field.Name)(0), Reflection.FieldInfo)

                            ' A Nothing value makes ToString throw, which is also caught and skips
                            ' the member.
                            If CustomerOrder_FieldInfoOld.GetValue(typOriginalObject).ToString = CustomerOrder_FieldInfoNew.GetValue(typNewObject).ToString Then Continue For
                        Catch ex As Exception
                            Continue For
                        End Try

                        ChangeLogObject = New cls_CustomerOrderChangeLog
                        With ChangeLogObject
                            ' A new entry always gets ID 0; the insert builder does not write ID.
                            .ID = 0
                            ' Because the check just reset these shared values, a field linked to
                            ' two or more reasons gets ReasonID 0 and an empty ReasonCode.
                            .ReasonID = _lOneReasonID
                            .ChangedFieldID = lChangedFieldID
                            .CustomerOrderID = typNewObject.ID
                            .ValueBefore = CustomerOrder_FieldInfoOld.GetValue(typOriginalObject).ToString
                            ' This is the text an unset DateTime gives under a culture that
                            ' formats dates this way; such values are logged as empty, while under
                            ' other cultures the text does not match and is kept.
                            If .ValueBefore = "1/01/0001 12:00:00 AM" Then .ValueBefore = ""
                            .ValueAfter = CustomerOrder_FieldInfoNew.GetValue(typNewObject).ToString
                            If .ValueAfter = "1/01/0001 12:00:00 AM" Then .ValueAfter = ""

                            ._PrincipalID = typNewObject.PrincipalID
                            ._ChangedFieldName = Field.Name
                            ._ReasonCode = _sOneReasonCode

                        End With
                        GetLstChangedFields_ToLog.Add(ChangeLogObject)
                    End If

                Catch ex As Exception

                End Try

            Next

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the field Param ID for the name and principal, or 0 when nothing matches, when the
    ''' query fails or when an exception is raised. A match needs an active field Param whose Code
    ''' equals the name, an active reason-field link for that principal, and an active reason Param.
    ''' </summary>
    Public Shared Function CheckIfNeedToLogThisFieldName(ByVal sFieldName As String, ByVal lPrincipalID As Int64, ByVal typConnection As clsConnectionVars) As Long
        CheckIfNeedToLogThisFieldName = 0
        ' The shared reason values are cleared before anything else, so every early return leaves
        ' them at 0 and empty.
        _lOneReasonID = 0
        _sOneReasonCode = ""

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT FLD.ID, RSN.ID as RSNID, RSN.Code as RSNCode  "
            sSQL &= " FROM Param FLD "
            sSQL &= " JOIN Param RSNFLD ON RSNFLD.NumField2 = FLD.ID and RSNFLD.Param =  'CUSTOMER_ORDER_CHANGE_LOG_REASON_FIELD' AND RSNFLD.Active = 1 AND RSNFLD.Numfield3 = " & lPrincipalID
            sSQL &= " JOIN Param RSN ON RSN.ID = RSNFLD.NumField1 and RSN.Param =  'CUSTOMER_ORDER_CHANGE_LOG_REASON' AND RSN.Active = 1 "
            sSQL &= " WHERE FLD.Param = 'CUSTOMER_ORDER_CHANGE_LOG_FIELD'  AND FLD.Active = 1  "
            sSQL &= " AND FLD.Code = '" & Replace(sFieldName, "'", "''") & "'"
            Dim dtsFieldID As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsFieldID) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return CheckIfNeedToLogThisFieldName
            End If

            ' After the error case above, any result other than False returns 0.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsFieldID) <> DBConnector.TrueFalseErrorType.False Then
                Return CheckIfNeedToLogThisFieldName
            End If

            ' With several matching rows, the field ID is taken from the first row.
            CheckIfNeedToLogThisFieldName = dtsFieldID.Tables(0).Rows(0).Item("ID")
            ' For example, a field linked to two reasons gives two rows, so the shared reason
            ' values stay at 0 and empty.
            If dtsFieldID.Tables(0).Rows.Count = 1 Then
                _lOneReasonID = dtsFieldID.Tables(0).Rows(0).Item("RSNID")
                _sOneReasonCode = dtsFieldID.Tables(0).Rows(0).Item("RSNCode")
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
            CheckIfNeedToLogThisFieldName = 0
        End Try


    End Function

End Class
