' Maps rows of TMS_ManifestLineNotDeliveredReason to cls_TMS_ManifestLineNotDeliveredReason
' objects and back. The GetSQL_ functions only build SQL text. The Get functions run the select
' and pass the data set to Populate, while Insert and Update run built text inside a connector
' transaction, committing on success and rolling back and reporting on failure. Every member
' reports exceptions through the connection's handler instead of throwing, so callers get a new
' empty object, False or a LogCriticalError command rather than an exception.
' ManifestLineNotDeliveredReason_IsUsed separately checks whether an active
' PDA_NOT_DELIVERED_REASON parameter row exists.
Imports ICS.Core.CentralHandlerLibrary
Imports ICS.Core.DBCommon

Public Class clsTMSManifestLineNotDeliveredReason
#Region "Populate Functions"
    ''' <summary>
    ''' Reads row iRow (default 0) of the first table. The object is created before the Try, so an
    ''' empty data set or a connector error yields a new, unfilled instance. An exception partway
    ''' through leaves only the fields assigned so far.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestLineNotDeliveredReason(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_ManifestLineNotDeliveredReason

        Populate_TMS_ManifestLineNotDeliveredReason = New cls_TMS_ManifestLineNotDeliveredReason

        Try
            Dim eResult As DBConnector.TrueFalseErrorType

            eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf eResult = DBConnector.TrueFalseErrorType.False Then

                ' iRow is not range-checked here; an index past the last row raises and is caught
                ' below.
                With dtsDataset.Tables(0).Rows(iRow)
                    ' CLng throws on DBNull, so ID, ManifestLineID, ReasonID and CreatedUserID
                    ' must be non-null. ReasonNote turns a null into an empty string through
                    ' ToString.
                    Populate_TMS_ManifestLineNotDeliveredReason.ID = CLng(.Item("ID"))
                    Populate_TMS_ManifestLineNotDeliveredReason.ManifestLineID = CLng(.Item("ManifestLineID"))
                    Populate_TMS_ManifestLineNotDeliveredReason.ReasonID = CLng(.Item("ReasonID"))
                    Populate_TMS_ManifestLineNotDeliveredReason.ReasonNote = .Item("ReasonNote").ToString()
                    ' CreatedDateTime is the only column checked for DBNull; when it is null the
                    ' object keeps its default date.
                    If Not IsDBNull(.Item("CreatedDateTime")) Then
                        Populate_TMS_ManifestLineNotDeliveredReason.CreatedDateTime = CDate(.Item("CreatedDateTime"))
                    End If
                    Populate_TMS_ManifestLineNotDeliveredReason.CreatedUserID = CLng(.Item("CreatedUserID"))
                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs a single UPDATE in its own transaction. Unlike Insert, it has no option to join a
    ''' transaction the caller already opened.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestLineNotDeliveredReason(ByVal typTMS_ManifestLineNotDeliveredReason As cls_TMS_ManifestLineNotDeliveredReason, ByVal typConnection As clsConnectionVars) As Boolean


        UpdateTMS_ManifestLineNotDeliveredReason = False

        Try

            Dim sSQL As String = ""

            ' Begin, execute, then commit only if execution succeeded. A failed execute and a
            ' failed commit both lead to rollback, an error report and a False result.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_ManifestLineNotDeliveredReason(typTMS_ManifestLineNotDeliveredReason, typConnection)
            UpdateTMS_ManifestLineNotDeliveredReason = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateTMS_ManifestLineNotDeliveredReason Then
                UpdateTMS_ManifestLineNotDeliveredReason = typConnection.dbcConnector.CommitTransaction
            End If
            If Not UpdateTMS_ManifestLineNotDeliveredReason Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception after the transaction began also rolls back before being reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' When bWithinTransaction is True, the statement runs on the caller's open transaction, and
    ''' the caller owns the commit, the rollback and the reporting of a False result. When it is
    ''' False, this function opens and closes its own transaction.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestLineNotDeliveredReason(ByVal typTMS_ManifestLineNotDeliveredReason As cls_TMS_ManifestLineNotDeliveredReason, ByVal typConnection As clsConnectionVars, ByVal bWithinTransaction As Boolean) As Boolean

        InsertTMS_ManifestLineNotDeliveredReason = False

        Try

            Dim sSQL As String = ""

            If Not bWithinTransaction Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' add TMS_ManifestLineNotDeliveredReason
            sSQL = GetSQL_Insert_TMS_ManifestLineNotDeliveredReason(typTMS_ManifestLineNotDeliveredReason, typConnection)
            ' In the caller-transaction case this execution result is returned directly, with no
            ' commit.
            InsertTMS_ManifestLineNotDeliveredReason = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bWithinTransaction Then
                If InsertTMS_ManifestLineNotDeliveredReason Then
                    InsertTMS_ManifestLineNotDeliveredReason = typConnection.dbcConnector.CommitTransaction
                End If
                If Not InsertTMS_ManifestLineNotDeliveredReason Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' Clears the connector's stored error after reporting it, a step Update does
                    ' not take.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If


        Catch ex As Exception
            ' RollbackTransaction is called here whether or not the transaction belongs to the
            ' caller.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ID is not written, so the stored row's ID does not come from the object. CreatedDateTime
    ''' comes from the server's getdate() and CreatedUserID from the handler's current user, so the
    ''' object's values for those two are not used. Only ReasonNote passes through Str2SQL; the
    ''' numeric IDs are concatenated as numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestLineNotDeliveredReason(ByVal typTMS_ManifestLineNotDeliveredReason As cls_TMS_ManifestLineNotDeliveredReason, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_TMS_ManifestLineNotDeliveredReason = ""

        Try

            With typTMS_ManifestLineNotDeliveredReason

                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason = " INSERT INTO [TMS_ManifestLineNotDeliveredReason] "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= " ( "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= "  [ManifestLineID] "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", [ReasonID] "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", [ReasonNote] "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", [CreatedDateTime] "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", [CreatedUserID] "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= " ) "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= " VALUES "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= " ( "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= "  " & .ManifestLineID
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", " & .ReasonID
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", getdate() "
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_ManifestLineNotDeliveredReason &= " ) "

            End With


        Catch ex As Exception
            ' On failure the returned text calls the LogCriticalError procedure with this method's
            ' name, so a caller that executes the result runs that call instead of an empty
            ' statement.
            GetSQL_Insert_TMS_ManifestLineNotDeliveredReason = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column except ID and CreatedDateTime for the row whose ID matches.
    ''' CreatedUserID comes from the object here, unlike Insert, which uses the current user.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestLineNotDeliveredReason(ByVal typTMS_ManifestLineNotDeliveredReason As cls_TMS_ManifestLineNotDeliveredReason, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_TMS_ManifestLineNotDeliveredReason = ""

        Try

            With typTMS_ManifestLineNotDeliveredReason

                GetSQL_Update_TMS_ManifestLineNotDeliveredReason = " UPDATE [TMS_ManifestLineNotDeliveredReason] "
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= " SET "

                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= "  [ManifestLineID] = " & .ManifestLineID
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= ", [ReasonID] = " & .ReasonID
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= ", [ReasonNote] = " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= ", [CreatedUserID] = " & .CreatedUserID
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= " WHERE "
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= " [ID] "
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= " = "
                ' The object's ID alone selects the row, so only that one row is changed.
                GetSQL_Update_TMS_ManifestLineNotDeliveredReason &= .ID

            End With

        Catch ex As Exception
            GetSQL_Update_TMS_ManifestLineNotDeliveredReason = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only builds the DELETE text; the caller must run it, for example through the connector
    ''' inside a transaction as Insert does.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestLineNotDeliveredReason(ByVal typTMS_ManifestLineNotDeliveredReason As cls_TMS_ManifestLineNotDeliveredReason, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_TMS_ManifestLineNotDeliveredReason = ""

        Try

            GetSQL_Delete_TMS_ManifestLineNotDeliveredReason = " DELETE [TMS_ManifestLineNotDeliveredReason] "
            GetSQL_Delete_TMS_ManifestLineNotDeliveredReason &= " WHERE "
            GetSQL_Delete_TMS_ManifestLineNotDeliveredReason &= " [ID] = " & typTMS_ManifestLineNotDeliveredReason.ID

        Catch ex As Exception
            GetSQL_Delete_TMS_ManifestLineNotDeliveredReason = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must bring its own leading
    ''' space and keyword, e.g. " WHERE [ID] = 7". The default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestLineNotDeliveredReason(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_TMS_ManifestLineNotDeliveredReason = ""

        Try

            GetSQL_TMS_ManifestLineNotDeliveredReason = " SELECT "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= "  [ID] "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= ", [ManifestLineID] "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= ", [ReasonID] "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= ", [ReasonNote] "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= ", [CreatedDateTime] "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= ", [CreatedUserID] "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= " FROM [TMS_ManifestLineNotDeliveredReason] "
            GetSQL_TMS_ManifestLineNotDeliveredReason &= sCondition

        Catch ex As Exception
            GetSQL_TMS_ManifestLineNotDeliveredReason = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. For example, ID 42
    ''' gives " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetTMS_ManifestLineNotDeliveredReason(ByVal lTMS_ManifestLineNotDeliveredReasonID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestLineNotDeliveredReason

        GetTMS_ManifestLineNotDeliveredReason = New cls_TMS_ManifestLineNotDeliveredReason

        Try

            GetTMS_ManifestLineNotDeliveredReason = GetTMS_ManifestLineNotDeliveredReason(" WHERE [ID] = " & lTMS_ManifestLineNotDeliveredReasonID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 is mapped, so further matching rows are ignored. No match yields a new, unfilled
    ''' object.
    ''' </summary>
    Public Shared Function GetTMS_ManifestLineNotDeliveredReason(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestLineNotDeliveredReason

        GetTMS_ManifestLineNotDeliveredReason = New cls_TMS_ManifestLineNotDeliveredReason

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_ManifestLineNotDeliveredReason(typConnection, sSearchClause)

            GetTMS_ManifestLineNotDeliveredReason = Populate_TMS_ManifestLineNotDeliveredReason(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' True only when the query succeeds and returns a row. An empty result, a connector error and
    ''' an exception all give False, and of these only the exception is reported.
    ''' </summary>
    Public Shared Function ManifestLineNotDeliveredReason_IsUsed(ByVal typConnection As clsConnectionVars) As Boolean

        ManifestLineNotDeliveredReason_IsUsed = False

        Try
            Dim sSQL As String = ""
            Dim dtsResult As DataSet
            ' TOP 1 is enough because only the presence of an active row matters.
            sSQL = "SELECT TOP 1 ID from Param WHERE Param.Param = 'PDA_NOT_DELIVERED_REASON' AND Active = 1"

            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = DBConnector.TrueFalseErrorType.False Then

                ManifestLineNotDeliveredReason_IsUsed = True

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


#End Region
End Class
