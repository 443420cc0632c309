''' <summary>
''' Reads and writes rows of the RePrintAuditLog table, each recording a document reprint with its
''' report item, reference ID, reason, users and print count. The GetSQL_ routines build SQL text
''' from a cls_RePrintAuditLog. The insert and update routines run that text inside a connector
''' transaction, committing on success and rolling back on failure. InsertRePrintEntries writes one
''' row per dictionary entry and can join a transaction the caller already holds. The Get routines
''' build a SELECT with a caller-supplied clause and map its first row through
''' Populate_RePrintAuditLog. Errors are reported through the connection's handler rather than
''' thrown, so callers see False or an object left at its defaults.
''' </summary>
Public Class clsRePrintAuditLog

#Region "Populate Routines"

    ''' <summary>
    ''' Maps row iRow (0 by default) of the first table into a new object. An empty dataset returns
    ''' the object at its defaults. A connector error is reported and also returns the defaults.
    ''' </summary>
    Public Shared Function Populate_RePrintAuditLog(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_RePrintAuditLog

        Dim typRePrintAuditLog As New cls_RePrintAuditLog()

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Handle all operations that occured within the procedure...
                Case DBConnector.TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(iRow)
                        ' These assignments rely on implicit conversion, so a DBNull in any column
                        ' other than ManualReason or PrintWhen throws. The Catch reports it, and
                        ' the object keeps the fields already set.
                        typRePrintAuditLog.ID = .Item("ID")
                        typRePrintAuditLog.ReportItem = .Item("ReportItem")
                        typRePrintAuditLog.ReferenceID = .Item("ReferenceID")
                        typRePrintAuditLog.ReprintReasonID = .Item("ReprintReasonID")
                        ' ToString turns a DBNull reason into text instead of failing.
                        typRePrintAuditLog.ManualReason = .Item("ManualReason").ToString()
                        typRePrintAuditLog.UserID = .Item("UserID")
                        typRePrintAuditLog.AuthorisationUserID = .Item("AuthorisationUserID")
                        ' A null PrintWhen leaves the object's own default value in place.
                        If Not IsDBNull(.Item("PrintWhen")) Then
                            typRePrintAuditLog.PrintWhen = .Item("PrintWhen")
                        End If
                        typRePrintAuditLog.PrintCount = .Item("PrintCount")
                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
        End Try

        Return typRePrintAuditLog

    End Function

#End Region

#Region "Update Routines"

    ''' <summary>
    ''' Builds the UPDATE for the object's ID, runs it and commits only if it succeeded. A failed
    ''' statement or a failed commit rolls back and reports the connector's stored error. Unlike the
    ''' insert routine, it does not clear that error afterwards.
    ''' </summary>
    Public Shared Function UpdateRePrintAuditLog(ByVal typRePrintAuditLog As DBStructure.cls_RePrintAuditLog, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        Dim bolSuccess As Boolean = False

        Try

            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_RePrintAuditLog(typRePrintAuditLog, typConnection)

            bolSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolSuccess Then
                bolSuccess = typConnection.dbcConnector.CommitTransaction()
                ' Log the changes - Do all logging within the populate routines
            End If

            ' Reached both when the statement failed and when the commit failed.
            If Not bolSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccess

    End Function

    ''' <summary>
    ''' Inserts one row with the same transaction handling as the update routine.
    ''' </summary>
    Public Shared Function InsertRePrintAuditLog(ByVal typRePrintAuditLog As DBStructure.cls_RePrintAuditLog, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        Dim bolSuccess As Boolean = False

        Try

            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_RePrintAuditLog(typRePrintAuditLog, typConnection)

            bolSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolSuccess Then
                bolSuccess = typConnection.dbcConnector.CommitTransaction()
                ' Log the changes - Do all logging within the populate routines
            End If

            If Not bolSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccess

    End Function


    ''' <summary>
    ''' Stores a re-print audit entry for each of the given printed documents
    ''' </summary>
    ''' <param name="iReportItem"></param>
    ''' <param name="lAuthorisedUserID"></param>
    ''' <param name="lRePrintReasonID"></param>
    ''' <param name="sManualReason"></param>
    ''' <param name="dicDocuments"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bWithinTxn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertRePrintEntries(ByVal iReportItem As enumICSFormsReportItem, ByVal lAuthorisedUserID As Long, ByVal lRePrintReasonID As Long, ByVal sManualReason As String, ByVal dicDocuments As Dictionary(Of Long, Integer), ByVal typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

        ' bolSuccess starts False, so an empty dictionary ends False. Without bWithinTxn, that
        ' also rolls back and reports an error. With bWithinTxn, False is simply returned.
        Dim bolSuccess As Boolean

        Try

            Dim strSQL As String = ""
            ' One object is reused for every entry. Each pass sets every field the insert SQL
            ' reads, so no value carries over from the previous row.
            Dim typRePrintAuditLog As New cls_RePrintAuditLog()

            ' When bWithinTxn is True the caller owns the transaction. Nothing is begun, committed
            ' or rolled back here, so the caller must act on a False result itself.
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            For Each lReferenceID As Long In dicDocuments.Keys

                typRePrintAuditLog.ReportItem = iReportItem
                typRePrintAuditLog.ReferenceID = lReferenceID
                typRePrintAuditLog.ReprintReasonID = lRePrintReasonID
                typRePrintAuditLog.ManualReason = sManualReason

                typRePrintAuditLog.AuthorisationUserID = lAuthorisedUserID
                typRePrintAuditLog.UserID = typConnection.chlHandler.UserID
                ' The dictionary maps reference ID to print count. For example, {501: 2, 502: 1}
                ' inserts two rows, with PrintCount 2 and 1.
                typRePrintAuditLog.PrintCount = dicDocuments(lReferenceID)

                strSQL = GetSQL_Insert_RePrintAuditLog(typRePrintAuditLog, typConnection)

                bolSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                ' Stops at the first failed insert. Rows already inserted stay in the open
                ' transaction and are rolled back below when this method owns it.
                If Not bolSuccess Then
                    Exit For
                End If
            Next


            If Not bWithinTxn Then
                If bolSuccess Then
                    bolSuccess = typConnection.dbcConnector.CommitTransaction()
                    ' Log the changes - Do all logging within the populate routines
                End If

                If Not bolSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If

        Catch ex As Exception
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccess

    End Function

#End Region

#Region "SQL Routines"

    ''' <summary>
    ''' Numeric fields are concatenated directly, and only ManualReason goes through Str2SQL.
    ''' PrintWhen comes from the server's GetDate(). On an exception the routine returns an EXEC
    ''' LogCriticalError statement naming this method, so the caller runs that statement instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_RePrintAuditLog(ByVal typRePrintAuditLog As cls_RePrintAuditLog, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typRePrintAuditLog

                strSQL = " INSERT INTO [RePrintAuditLog] "
                strSQL &= " ( "
                strSQL &= "  [ReportItem] "
                strSQL &= ", [ReferenceID] "
                strSQL &= ", [ReprintReasonID] "
                strSQL &= ", [ManualReason] "
                strSQL &= ", [UserID] "
                strSQL &= ", [AuthorisationUserID] "
                strSQL &= ", [PrintWhen] "
                strSQL &= ", [PrintCount] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .ReportItem
                strSQL &= ", " & .ReferenceID
                strSQL &= ", " & .ReprintReasonID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                strSQL &= ", " & .UserID
                strSQL &= ", " & .AuthorisationUserID
                strSQL &= ", GetDate() "
                strSQL &= ", " & .PrintCount
                strSQL &= " ) "
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    Public Shared Function GetSQL_Update_RePrintAuditLog(ByVal typRePrintAuditLog As cls_RePrintAuditLog, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typRePrintAuditLog

                strSQL = " UPDATE [RePrintAuditLog] "
                strSQL &= " SET "
                strSQL &= "  [ReportItem] = " & .ReportItem
                strSQL &= ", [ReferenceID] = " & .ReferenceID
                strSQL &= ", [ReprintReasonID] = " & .ReprintReasonID
                strSQL &= ", [ManualReason] = " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                strSQL &= ", [UserID] = " & .UserID
                strSQL &= ", [AuthorisationUserID] = " & .AuthorisationUserID
                ' An update also stamps PrintWhen with the current server time, so the stored time
                ' reflects the last update rather than the first print.
                strSQL &= ", [PrintWhen] = GetDate() "
                strSQL &= ", [PrintCount] = " & .PrintCount
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE by ID and only returns it; the caller must run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_RePrintAuditLog(ByVal typRePrintAuditLog As cls_RePrintAuditLog, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [RePrintAuditLog] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typRePrintAuditLog.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended word for word after the FROM clause. It must start with a space and a
    ''' clause such as WHERE or ORDER BY. An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_RePrintAuditLog(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [ReportItem] "
            strSQL &= ", [ReferenceID] "
            strSQL &= ", [ReprintReasonID] "
            strSQL &= ", [ManualReason] "
            strSQL &= ", [UserID] "
            strSQL &= ", [AuthorisationUserID] "
            strSQL &= ", [PrintWhen] "
            strSQL &= ", [PrintCount] "
            strSQL &= " FROM [RePrintAuditLog] "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

#End Region

#Region "Get Routines"

    ''' <summary>
    ''' Simply just gets it by id
    ''' </summary>
    ''' <param name="lRePrintAuditLogID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRePrintAuditLog(ByVal lRePrintAuditLogID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As cls_RePrintAuditLog

        Dim typRePrintAuditLog As New cls_RePrintAuditLog()

        Try

            ' Delegates to the string overload with an ID clause. If no row matches, the object is
            ' returned at its defaults.
            typRePrintAuditLog = GetRePrintAuditLog(" WHERE [ID] = " & lRePrintAuditLogID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRePrintAuditLog

    End Function

    ''' <summary>
    ''' Gets the most recent re-print audit log entry for the given document
    ''' </summary>
    ''' <param name="iReportItem"></param>
    ''' <param name="lReferenceID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRePrintAuditLog(ByVal iReportItem As enumICSFormsReportItem, ByVal lReferenceID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As cls_RePrintAuditLog

        Dim typRePrintAuditLog As New cls_RePrintAuditLog()

        Try

            ' The descending PrintWhen order puts the newest entry first, and Populate reads row
            ' 0, so the latest entry for this document is returned.
            typRePrintAuditLog = GetRePrintAuditLog(" WHERE [ReportItem] = " & CInt(iReportItem) & " AND ReferenceID = " & lReferenceID & " ORDER BY PrintWhen DESC", typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRePrintAuditLog

    End Function


    ''' <summary>
    ''' Runs the query and maps only the first returned row. Any other rows are ignored.
    ''' </summary>
    Public Shared Function GetRePrintAuditLog(ByVal sSearchClause As String, ByVal typConnection As DBStructure.clsConnectionVars) As cls_RePrintAuditLog

        Dim typRePrintAuditLog As New cls_RePrintAuditLog()

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_RePrintAuditLog(typConnection, sSearchClause)
            typRePrintAuditLog = Populate_RePrintAuditLog(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRePrintAuditLog

    End Function

#End Region

#Region "Interface Class - IRePrintAuthority"

    ''' <summary>
    ''' An implementer receives an audit entry through a write-only property and exposes an
    ''' authorised user ID for reading.
    ''' </summary>
    Public Interface IRePrintAuthority

        WriteOnly Property RePrintAuditLog As cls_RePrintAuditLog
        ReadOnly Property AuthorisedUserID As Long

    End Interface

#End Region

End Class
